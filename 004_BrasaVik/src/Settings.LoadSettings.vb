' Copies the application's stored configuration into the Settings form's controls, so the form
' shows the current values. LoadSettings first calls LoadOptions, then reads one registry value,
' then transfers a long run of shared variables into checkboxes, numeric fields, text boxes and
' radio buttons, grouped by feature area. Many variables are compared against fixed constants
' rather than copied, so a control is checked only when its variable holds one exact value.
' AntispywareVersion decides whether one control is disabled and which constant another is
' compared with. RefreshSettingsView runs last, and only when no step before it throws.
Partial Public Class Settings
    Inherits Form

#Region "Load Settings"
    ''' <summary>
    ''' LoadOptions is called outside the Try block, so an exception from it reaches the caller
    ''' instead of DeveloperLog. Control properties are written directly, so the call belongs on the
    ''' form's UI thread.
    ''' </summary>
    Public Sub LoadSettings()
        LoadOptions()
        Try
            ' Reads value s1 under key s61. Nothing comes back both when the key is missing and
            ' when the value is missing, because Nothing is also the default passed.
            Dim RegistryValue As Object = My.Computer.Registry.GetValue(s61, s1, Nothing)
            ' Load Suspect Behavior Guard
            If RegistryValue = s61 Then
                ' The guard is on only when the stored value equals the same constant used as the
                ' key path.
                CheckBox40.Checked = True
                sbs = True
            ElseIf RegistryValue Is Nothing Then
                ' A missing value turns the guard off. Any other value that does not match leaves
                ' both the checkbox and sbs as they were before this call.
                CheckBox40.Checked = False
                sbs = False
            End If
            RegistryValue = Nothing

            ' Load Real-time Scanning
            CheckBox17.Checked = rtfp
            CheckBox8.Checked = rtcf
            CheckBox9.Checked = rtgy
            CheckBox7.Checked = rtgd
            CheckBox6.Checked = rtph
            CheckBox1.Checked = rtpu
            ' NumericUpDown.Value throws ArgumentOutOfRangeException when the assigned number lies
            ' outside the control's Minimum to Maximum range. That jumps to the Catch block and
            ' skips every later control. The same applies to each NumericUpDown assignment below.
            NumericUpDown9.Value = rtfz
            NumericUpDown8.Value = rtpz
            CheckBox4.Checked = RealTimeOption1
            CheckBox5.Checked = RealTimeOption2
            CheckBox13.Checked = RealTimeOption3
            CheckBox19.Checked = RealTimeOption4
            NumericUpDown5.Value = RealTimeLimit

            ' Load Windows Firewall
            CheckBox2.Checked = WindowsFirewallProtection
            ' The stored interval is divided by 60 for display. For example, 300 shows as 5, while
            ' 90 gives 1.5 because / produces a fractional result.
            NumericUpDown4.Value = WindowsFirewallCheckInterval / 60
            CheckBox3.Checked = OptimalWindowsFirewallConfiguration
            NumericUpDown1.Value = PreviousSetWFC

            ' Load Automatic Scan
            CheckBox41.Checked = AutoScanFiles
            CheckBox42.Checked = AutoScanFolders
            CheckBox43.Checked = AutoScanOption
            CheckBox39.Checked = CloudCharacteristicSearch

            ' Load Browser Addon Analysis
            If AntispywareVersion < s62 Then
                ' When AntispywareVersion is below s62, the box is forced off and locked whatever
                ' BrowserAddonAnalysis holds.
                CheckBox22.Checked = False
                CheckBox22.Enabled = False
            Else
                CheckBox22.Checked = BrowserAddonAnalysis
            End If
            CheckBox20.Checked = TrackingCookiesScan

            ' Load Connection Guard
            CheckBox14.Checked = ConnectionGuard
            CheckBox16.Checked = FullPacketInspection
            CheckBox15.Checked = ConnectionGuardOption
            ' And evaluates both operands. Label75 is hidden only when the option is off and
            ' RandomForestGrown is zero; otherwise its visibility is left unchanged.
            If Not CheckBox15.Checked And RandomForestGrown = 0 Then
                Label75.Visible = False
            End If

            ' Load Experimental
            CheckBox10.Checked = DirectTCPIPConnection
            CheckBox11.Checked = DirectUDPIPConnection

            NumericUpDown2.Value = DPIPacketSize
            CheckBox37.Checked = YerbaddestIntelligenceScanForTCPUDP
            CheckBox18.Checked = FullPortScan

            ' Load Server List Speed Configuration
            CheckBox46.Checked = LoadBlackListAtStartup
            CheckBox47.Checked = BlackListReplaceOlderEntries
            NumericUpDown3.Value = ServerPingTimeout
            CheckBox21.Checked = AutoList
            CheckBox23.Checked = IPv6Support

            ' Load Drivers
            CheckBox45.Checked = DriverSupport

            ' Load Update Lets
            CheckBox12.Checked = UpdateLetApplication

            ' Load Log Configurations
            CheckBox25.Checked = ApplicationEvent
            CheckBox24.Checked = MalwareLog
            CheckBox26.Checked = VoodooProtectorSuspectProcessLog
            CheckBox27.Checked = VoodooProtectorSuspectServiceLog
            CheckBox28.Checked = LogNewProcess

            ' Load SMTP Configuration
            '------------------------
            ProgramEmailHost.Text = SMTPHostConf
            ' The one host string fills two separate text boxes.
            TextBox1.Text = SMTPHostConf
            ProgramEmailUser.Text = MailAccount
            ProgramAddress.Text = EmailAlertsProgramAddress
            txt_ProgramName.Text = EmailAlertsProgramName
            txt_ReceiverEmail.Text = EmailAlertsReceiverAddress
            txt_SMTPAccount.Text = EmailAlertsSmtpServer
            txt_SMTPPort.Text = EmailAlertsSmtpPort
            TextBox2.Text = EmailAlertsText1
            TextBox3.Text = EmailAlertsText2
            TextBox4.Text = EmailAlertsText3
            TextBox5.Text = EmailAlertsText4
            TextBox6.Text = EmailAlertsText5

            ' Load Email Severity
            '------------------------
            If EmailAlertsSeverity = s63 Then
                ' Setting a RadioButton to False does not select another button in its group, so
                ' the group can end up with nothing selected.
                RadioButton5.Checked = True
            Else
                RadioButton5.Checked = False
            End If

            ' Load System Tray Configuration
            '-------------------------------
            If SystemTrayAlerts = s62 Then
                ' Each tray flag is checked only on an exact match with its own constant; any
                ' other value, including an empty one, clears it.
                CheckBox32.Checked = True
            Else
                CheckBox32.Checked = False
            End If
            If SystemTrayRest = s64 Then
                CheckBox33.Checked = True
            Else
                CheckBox33.Checked = False
            End If
            If SystemTrayRestLogin = s64 Then
                CheckBox34.Checked = True
            Else
                CheckBox34.Checked = False
            End If
            If SystemTrayMalware = s61 Then
                CheckBox35.Checked = True
            Else
                CheckBox35.Checked = False
            End If
            If AlertOncePerSession = s66 Then
                CheckBox36.Checked = True
            Else
                CheckBox36.Checked = False
            End If
            If SystemTrayOption1 = s61 Then
                CheckBox29.Checked = True
            Else
                CheckBox29.Checked = False
            End If
            If SystemTrayOption2 = s62 Then
                CheckBox30.Checked = True
            Else
                CheckBox30.Checked = False
            End If
            ' The severity flag is matched against a different constant by version: s62 below s66,
            ' s1 from s66 upward.
            If AntispywareVersion < s66 Then
                If SystemTraySeverity = s62 Then
                    CheckBox31.Checked = True
                Else
                    CheckBox31.Checked = False
                End If
            Else
                If SystemTraySeverity = s1 Then
                    CheckBox31.Checked = True
                Else
                    CheckBox31.Checked = False
                End If
            End If
            If SystemTrayOption3 = s65 Then
                CheckBox38.Checked = True
            Else
                CheckBox38.Checked = False
            End If
            If SystemTrayOption4 = s63 Then
                CheckBox44.Checked = True
            Else
                CheckBox44.Checked = False
            End If
            If SystemTrayOption5 = s65 Then
                CheckBox48.Checked = True
            Else
                CheckBox48.Checked = False
            End If

            ' Load Syslog Configuration
            '--------------------------
            TextBox17.Text = SyslogHost
            TextBox16.Text = SyslogPort
            TextBox18.Text = SyslogText1
            TextBox19.Text = SyslogText2
            TextBox20.Text = SyslogText3
            TextBox21.Text = SyslogText4
            TextBox22.Text = SyslogText5
            TextBox26.Text = syslogTS
            If syslogSV = s66 Then
                ' When radio buttons share a container, setting one to True unchecks its siblings.
                ' The order of the assignments in this block therefore decides which button stays
                ' selected.
                RadioButton9.Checked = True
            Else
                RadioButton9.Checked = False
            End If
            If syslogOption1 = s65 Then
                RadioButton9.Checked = True
            Else
                RadioButton9.Checked = False
            End If
            If systemlogTF = s65 Then
                RadioButton12.Checked = True
            Else
                RadioButton12.Checked = False
            End If
            If syslogOption2 = s64 Then
                RadioButton12.Checked = True
            Else
                RadioButton12.Checked = False
            End If
            If syslogOption3 = s61 Then
                RadioButton10.Checked = True
            Else
                RadioButton10.Checked = False
            End If
            If syslogOption4 = s61 Then
                RadioButton11.Checked = True
            Else
                RadioButton11.Checked = False
            End If
            If syslogOption5 = s67 Then
                RadioButton13.Checked = True
            Else
                RadioButton13.Checked = False
            End If
            If syslogOption6 = s3 Then
                RadioButton14.Checked = True
            Else
                RadioButton14.Checked = False
            End If
            If syslogOption7 = s66 Then
                RadioButton15.Checked = True
            Else
                RadioButton15.Checked = False
            End If
            If syslogOption8 = s64 Then
                RadioButton16.Checked = True
            Else
                RadioButton16.Checked = False
            End If
            If syslogOption9 = s62 Then
                RadioButton17.Checked = True
            Else
                RadioButton17.Checked = False
            End If
            If syslogOption10 = s67 Then
                RadioButton18.Checked = True
            Else
                RadioButton18.Checked = False
            End If
            If syslogOption11 = s66 Then
                RadioButton19.Checked = True
            Else
                RadioButton19.Checked = False
            End If
            If syslogOption12 = s64 Then
                RadioButton20.Checked = True
            Else
                RadioButton20.Checked = False
            End If
            ' This refresh is reached only when every control above was filled without an
            ' exception.
            RefreshSettingsView()

        Catch ex As Exception
            ' Only the message and stack trace are recorded, joined by s3. Controls assigned
            ' before the failure keep their new values, later ones keep their old values, and
            ' nothing else here tells the user.
            DeveloperLog.LogError(s3 & ex.Message & s3 & ex.StackTrace)
        End Try

    End Sub
#End Region


End Class
