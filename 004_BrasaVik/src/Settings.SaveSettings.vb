' Collects every choice made on this settings form into the shared SharedLogic properties, copies
' a set of SharedLogic strings into VSSettings under short keys, updates start-with-Windows
' through the service, then closes the form and asks SharedLogic to persist everything. Checkbox
' states are stored as Booleans, numeric inputs are converted (some scaled), text inputs are
' lowercased, and many options store either a value from Common.ReturnRandomString or Nothing. The
' mouse handlers let the user move the window by pressing on the form or on one of four drag
' surfaces. All of these handlers share a single dragging flag and one pair of offsets.
' OptionToggled hands option changes to RefreshOptionStates.
Partial Public Class Settings
    Inherits System.Windows.Forms.Form


#Region "Fields"

    ''' <summary>
    ''' Set by any MouseDown handler below and cleared by any MouseUp handler; the MouseMove
    ''' handlers reposition the window only while it is True, so plain hovering does nothing.
    ''' </summary>
    Private dragging As Boolean
    ''' <summary>
    ''' Distance in screen pixels from the form's left edge to the cursor at press time, kept so the
    ''' window keeps the same grip point. For example, Left 100 and cursor X 130 give 30, and a
    ''' later cursor X of 200 puts Left at 170.
    ''' </summary>
    Private dragOffsetX As Integer
    ''' <summary>
    ''' Vertical counterpart of dragOffsetX, measured from the form's top edge. For example, Top 50
    ''' and cursor Y 62 give 12, and a later cursor Y of 300 puts Top at 288.
    ''' </summary>
    Private dragOffsetY As Integer


#End Region


    ''' <summary>
    ''' Everything runs inside one Try block. If any assignment or call throws, the remaining
    ''' assignments, the VSSettings writes, the start-with-Windows update, the Close call and the
    ''' final persist are all skipped, and the error is only logged.
    ''' </summary>
    Private Sub SaveSettings()
        Try
            ' Checked is already a Boolean, so each checkbox maps one to one onto its SharedLogic
            ' flag with no conversion.
            SharedLogic.NotifyTrayIcons = NotifyTrayIcons.Checked

            SharedLogic.EnableProcessControl = EnableProcessControl.Checked
            SharedLogic.EnableDeviceControl = EnableDeviceControl.Checked
            SharedLogic.EnableNetworkControl = EnableNetworkControl.Checked
            SharedLogic.EnableFileWriteBlocking = EnableFileWriteBlocking.Checked
            SharedLogic.EnableRunKeyBlocking = EnableRunKeyBlocking.Checked


            ' Convert.ToInt32 turns the control's Value into an Integer. If that value is a
            ' fractional Decimal, it is rounded to the nearest whole number with halves going to
            ' even, so 2.5 becomes 2 and 3.5 becomes 4.
            SharedLogic.ScanTime = Convert.ToInt32(ScanTime.Value)
            SharedLogic.TimeOutActivity = Convert.ToInt32(TimeOutActivity.Value)


            SharedLogic.EnableSandBoxing = EnableSandBoxing.Checked
            SharedLogic.EnableSandBoxingNotification = EnableNotifications.Checked
            SharedLogic.EnableBypassSandBoxing = EnableBypass.Checked
            SharedLogic.LimitFileWriteAllocations = Convert.ToInt32(LimitFileWriteAllocations.Value)
            SharedLogic.LimitRegistryWriteAllocations = Convert.ToInt32(LimitRegistryWriteAllocations.Value)
            SharedLogic.LimitRunKeyWriteAllocations = Convert.ToInt32(LimitRunKeyWriteAllocations.Value)
            SharedLogic.EnableCheckDropFileAllocation = EnableCheckDropFileAllocation.Checked
            SharedLogic.EnableSandBoxingConnectionHistory = EnableConnectionHistory.Checked
            ' The stored value is sixty times what the control shows, so an entry of 5 is saved as
            ' 300. Convert.ToInt32 is applied only after the multiplication.
            SharedLogic.LimitSandBoxingConnectionAllocation = Convert.ToInt32((LimitSandBoxingConnectionAllocation.Value * 60))
            SharedLogic.EnableSandBoxingLimitConnectionAllocation = EnableSandBoxingLimitConnectionAllocation.Checked
            SharedLogic.LimitSourceImageAllocation = Convert.ToInt32(LimitSourceImageAllocation.Value)
            SharedLogic.EnableSandBoxingRegistryControl = EnableSandBoxingRegistryControl.Checked
            SharedLogic.EnableSandBoxingDefaultRegistryValues = EnableSandBoxingDefaultRegistryValues.Checked
            SharedLogic.EnableSandBoxingsBlockNetworkControl = EnableSandBoxingsBlockNetworkControl.Checked
            SharedLogic.EnableSandBoxingCloudScanning = EnableSandBoxingCloudScanning.Checked
            SharedLogic.EnableSandBoxingFileSystemControl = EnableSandBoxingFileSystemControl.Checked
            SharedLogic.EnableSandBoxingHideBrowser = EnableSandBoxingHideBrowser.Checked
            SharedLogic.EnableSandBoxingPrivacyModeBrowser = EnableSandBoxingPrivacyModeBrowser.Checked
            SharedLogic.LimitSandboxingFileWriteAllocation = Convert.ToInt32(LimitSandboxingFileWriteAllocation.Value)
            ' This flag is forced to False on every save. No control on this form sets it.
            SharedLogic.EnableStartInTray = False
            SharedLogic.EnableSandBoxingShowAllProcesses = EnableSandBoxingShowAllProcesses.Checked


            SharedLogic.EnableAutomatedThreadManagement = EnableAutomatedThreadManagement.Checked
            SharedLogic.EnableScrapeMemory = EnableScrapeMemory.Checked

            ' AutoPosition is read back from SharedLogic near the end of this method to decide
            ' whether the shield is repositioned, so this assignment must stay ahead of that
            ' check.
            SharedLogic.AutoPosition = AutoPosition.Value
            SharedLogic.UseDefaultIconPosition = UseDefaultIconPosition.Checked
            ' The opacity is stored at ten times the control's value, so a value of 7 is saved as
            ' 70.0. The multiplication happens before CDbl.
            SharedLogic.HudOpacityLevel = CDbl(HUDOpacityLevel.Value * 10)
            SharedLogic.ShowHideHudControl = ShowHideHudControl.Checked


            ' Each lock password is lowercased before storing, so letter case is lost. For
            ' example, typing "AbC" stores "abc". An empty box stores an empty string, not
            ' Nothing.
            SharedLogic.AdministrationLockDownPassword = AdministrationLockDownPassword.Text.ToLower()
            SharedLogic.AdministrationLockSettingsPassword = AdministrationLockSettingsPassword.Text.ToLower()
            SharedLogic.AdministrationLockAllowedDevicesPassword = AdministrationLockAllowedDevicesPassword.Text.ToLower()
            SharedLogic.AdministrationLockAllowedApplicationsPassword = AdministrationLockAllowedApplicationsPassword.Text.ToLower()

            SharedLogic.AdministrationLockAllowedNetworkClientsPassword = AdministrationLockAllowedNetworkClientsPassword.Text.ToLower()
            SharedLogic.AdministrationLockAllowedNetworkProtocolsPassword = AdministrationLockAllowedNetworkProtocolsPassword.Text.ToLower()
            SharedLogic.AdministrationLockAllowedNetworkPortsPassword = AdministrationLockAllowedNetworkPortsPassword.Text.ToLower()

            SharedLogic.AdministrationLockAdvancedSandBoxingControlPassword = AdministrationLockAdvancedSandBoxingControlPassword.Text.ToLower()


            SharedLogic.LoadLastAppAtStart = LoadLastAppAtStart.Checked
            SharedLogic.EnableDebug = EnableDebug.Checked
            SharedLogic.AcceptSessionsForYourHelp = AcceptSessionsForYourHelp.Checked

            SharedLogic.VerboseDebugPerApplication = EnableVerboseDebugPerApp.Checked
            SharedLogic.AlwaysRemoveAdWare = AlwaysRemoveAdWare.Checked
            SharedLogic.NetworkEnabledAtStartup = NetworkEnabledAtStartup.Checked
            SharedLogic.DisableNetworkingAfterHoldDown = DisableNetworkingAfterHoldDown.Checked
            SharedLogic.DisableNetworkingAfterHoldDownAllowAlerts = DisableNetworkingAfterHoldDownAllowAlerts.Checked
            SharedLogic.EnableNetworkingAfterDisabling = EnableNetworkingAfterDisabling.Checked
            SharedLogic.EnableReportingPerApplication = EnableReportingPerApplication.Checked
            SharedLogic.EnableReportingPerDevice = EnableReportingPerDevice.Checked
            SharedLogic.EnableReportingPerCategory = EnableReportingPerCategory.Checked
            SharedLogic.EnableReportingWeekly = EnableReportingWeekly.Checked
            ' The weekly reporting value is stored as a Double, unlike the other numeric fields,
            ' which go through Convert.ToInt32.
            SharedLogic.ReportingWeekly = CDbl(ReportingWeekly.Value)

            ' The hash-check entries are lowercased like the passwords, so mixed-case input is
            ' saved in lower case only.
            SharedLogic.CheckLastHash = CheckLastHash.Text.ToLower()
            SharedLogic.CheckGoogleHash = CheckGoogleHash.Text.ToLower()
            SharedLogic.CheckAvgHash = CheckAvgHash.Text.ToLower()
            SharedLogic.CheckAviraHash = CheckAviraHash.Text.ToLower()
            SharedLogic.CheckAvastHash = CheckAvastHash.Text.ToLower()
            SharedLogic.CheckYANDEXHash = CheckYANDEXHash.Text.ToLower()
            SharedLogic.CheckFSecureHash = CheckFSecureHash.Text.ToLower()
            SharedLogic.CheckKasperskyHash = CheckKasperskyHash.Text.ToLower()
            SharedLogic.CheckESETHash = CheckESETHash.Text.ToLower()
            SharedLogic.CheckDrWebHash = CheckDrWebHash.Text.ToLower()
            SharedLogic.CheckAVGCloudHash = CheckAVGCloudHash.Text.ToLower()

            SharedLogic.EnableActivityControl = EnableActivityControl.Checked
            SharedLogic.EnableServiceControl = EnableServiceControl.Checked
            SharedLogic.EnableWMICControl = EnableWMICControl.Checked
            SharedLogic.EnableShadowProcessControl = EnableShadowProcessControl.Checked
            SharedLogic.EnableAPIHASHMonitoring = EnableApiHashMonitoring.Checked
            SharedLogic.EnableDropFileControl = EnableDropFileControl.Checked
            SharedLogic.EnableRunOnceKeyBlocking = EnableRunOnceKeyBlocking.Checked
            SharedLogic.EnableRunServicesKeyBlocking = EnableRunServicesKeyBlocking.Checked
            SharedLogic.EnableRunServicesOnceKeyBlocking = EnableRunServicesOnceKeyBlocking.Checked
            SharedLogic.EnableRunOnceExKeyBlocking = EnableRunOnceExKeyBlocking.Checked
            SharedLogic.EnableBrowserExtensionKeyBlocking = EnableBrowserExtensionKeyBlocking.Checked
            SharedLogic.EnableImageFileExecutionOptionKeyBlocking = EnableImageFileExecutionOptionKeyBlocking.Checked
            SharedLogic.EnableTerminateOnUnknownDropFiles = EnableTerminateOnUnknownDropFiles.Checked
            ' This per-interval count goes through Convert.ToInt32 like the other numeric limits,
            ' with the same rounding rule.
            SharedLogic.PEFilesAllowedRegistryPerInterval = Convert.ToInt32(PEFilesAllowedRegistryPerInterval.Value)
            SharedLogic.EnableRestrictMACAddressChanges = EnableRestrictMACAddressChanges.Checked
            SharedLogic.EnableDisableUACAltering = EnableDisableUACAltering.Checked
            SharedLogic.EnableDisableTaskManager = EnableDisableTaskManager.Checked
            SharedLogic.EnableDisableRegistryEditor = EnableDisableRegistryEditor.Checked
            SharedLogic.EnableDisableGPEdit = EnableDisableGPEdit.Checked

            ' From here on, each option follows one pattern. When the checkbox is ticked, the
            ' SharedLogic property receives the string that Common.ReturnRandomString returns for
            ' the given index. When it is unticked, the property is set to Nothing, so Nothing
            ' marks the option as off.
            If EnableRunKeyBlocking.Checked Then

                SharedLogic.ExcludedApplicationSources = Common.ReturnRandomString("", 5)
            Else
                SharedLogic.ExcludedApplicationSources = Nothing
            End If

            ' Same pattern: ticked stores the string for index 2, unticked stores Nothing.
            If EnableHostsBlocking.Checked Then
                SharedLogic.FileBasedBlockedTCPConnectionsExcluded = Common.ReturnRandomString("", 2)
            Else
                SharedLogic.FileBasedBlockedTCPConnectionsExcluded = Nothing
            End If

            ' Same pattern with index 7. The checkbox name and the property name differ, so trace
            ' by the code rather than the names.
            If EnableRemoveWindowsServices.Checked Then
                SharedLogic.AddWindowsServicesExcluded = Common.ReturnRandomString("", 7)
            Else
                SharedLogic.AddWindowsServicesExcluded = Nothing
            End If

            If EnableRemoveStartUpPrograms.Checked Then
                SharedLogic.AddStartUpProgramsExcluded = Common.ReturnRandomString("", 5)
            Else
                SharedLogic.AddStartUpProgramsExcluded = Nothing
            End If

            If EnableRemoveWindowsNetworks.Checked Then
                SharedLogic.AddWindowsNetworksExcluded = Common.ReturnRandomString("", 1)
            Else
                SharedLogic.AddWindowsNetworksExcluded = Nothing
            End If

            ' Index 0 is passed here; the pattern is otherwise the same as its neighbours.
            If EnableRemoveWSCFirewall.Checked Then
                SharedLogic.AddWSCFirewallExcluded = Common.ReturnRandomString("", 0)
            Else
                SharedLogic.AddWSCFirewallExcluded = Nothing
            End If

            If EnableRemoveWindowsFirewallStaticTCP.Checked Then
                SharedLogic.AddWindowsFirewallStaticTCPExcluded = Common.ReturnRandomString("", 6)
            Else
                SharedLogic.AddWindowsFirewallStaticTCPExcluded = Nothing
            End If

            If EnableRemoveKnownDependencies.Checked Then
                SharedLogic.AddKnownDependentServicesExcluded = Common.ReturnRandomString("", 2)
            Else
                SharedLogic.AddKnownDependentServicesExcluded = Nothing
            End If

            ' Stored unconditionally and lowercased, so an empty box saves an empty string rather
            ' than Nothing.
            SharedLogic.ExcludedDirectoryToScan = ExcludedDirectoryToScan.Text.ToLower()

            ' The branch decides which string is stored only when EnablePESentinal is ticked:
            ' index 3 when PEDirectoryTime compares lower, index 1 otherwise. When the box is
            ' unticked, both branches store Nothing, so the comparison has no effect.
            If SharedLogic.PEDirectoryTime < Common.ReturnRandomString("", 1) Then
                If EnablePESentinal.Checked Then
                    SharedLogic.WindowsAlerts = Common.ReturnRandomString("", 3)
                Else
                    SharedLogic.WindowsAlerts = Nothing
                End If
            Else
                If EnablePESentinal.Checked Then
                    SharedLogic.WindowsAlerts = Common.ReturnRandomString("", 1)
                Else
                    SharedLogic.WindowsAlerts = Nothing
                End If
            End If

            ' Same on/off pattern. The value stored here is written to VSSettings under "alch"
            ' further down.
            If EnableRegistryWriteControl.Checked Then
                SharedLogic.ValidApplicationDataBase = Common.ReturnRandomString("", 2)
            Else
                SharedLogic.ValidApplicationDataBase = Nothing
            End If

            ' Ticked stores the string for index 7; this property is later copied into VSSettings
            ' under "al".
            If EnableInstalledSoftwareControl.Checked Then
                SharedLogic.ValidApplicationFiles = Common.ReturnRandomString("", 7)
            Else
                SharedLogic.ValidApplicationFiles = Nothing
            End If

            ' Ticked stores the string for index 4; this property is later copied into VSSettings
            ' under "difd".
            If EnableDirectoryWrite.Checked Then
                SharedLogic.ValidFontDirectory = Common.ReturnRandomString("", 4)
            Else
                SharedLogic.ValidFontDirectory = Nothing
            End If

            ' Ticked stores the string for index 4; this property is later copied into VSSettings
            ' under "alnkeys".
            If EnableApplicationValidation.Checked Then
                SharedLogic.ValidApplicationSources = Common.ReturnRandomString("", 4)
            Else
                SharedLogic.ValidApplicationSources = Nothing
            End If

            ' Unlike its neighbours, this field is not gated by a checkbox. It always takes the
            ' lowercased text.
            SharedLogic.ValidApplicationsDatabase2 = ValidApplicationsDatabase2.Text.ToLower()

            ' Same on/off pattern with index 5.
            If EnableServiceKeyWriteControl.Checked Then
                SharedLogic.ServiceDataBase = Common.ReturnRandomString("", 5)
            Else
                SharedLogic.ServiceDataBase = Nothing
            End If

            If EnableAddProcessLock.Checked Then
                SharedLogic.ProcessLockDirectory = Common.ReturnRandomString("", 6)
            Else
                SharedLogic.ProcessLockDirectory = Nothing
            End If

            If EnableAddServiceLock.Checked Then
                SharedLogic.ServiceLockDirectory = Common.ReturnRandomString("", 8)
            Else
                SharedLogic.ServiceLockDirectory = Nothing
            End If

            ' From here to the end of the block, each lock and point property follows the same
            ' ticked-value or Nothing rule.
            If EnableScheduledTasks.Checked Then
                SharedLogic.ScheduledTasksPoint = Common.ReturnRandomString("", 8)
            Else
                SharedLogic.ScheduledTasksPoint = Nothing
            End If

            If EnableExeAssociationsControl.Checked Then
                SharedLogic.ExeAssociationPoint = Common.ReturnRandomString("", 8)
            Else
                SharedLogic.ExeAssociationPoint = Nothing
            End If

            If EnableRunServiceGroups.Checked Then
                SharedLogic.RunServicesPoint = Common.ReturnRandomString("", 4)
            Else
                SharedLogic.RunServicesPoint = Nothing
            End If

            If EnableUserInitialization.Checked Then
                SharedLogic.UserInitLogonPoint = Common.ReturnRandomString("", 7)
            Else
                SharedLogic.UserInitLogonPoint = Nothing
            End If

            If EnableShellControl.Checked Then
                SharedLogic.ShellPoint = Common.ReturnRandomString("", 5)
            Else
                SharedLogic.ShellPoint = Nothing
            End If

            If EnableDllControl.Checked Then
                SharedLogic.DllPoint = Common.ReturnRandomString("", 1)
            Else
                SharedLogic.DllPoint = Nothing
            End If

            If EnableAppInitControl.Checked Then
                SharedLogic.AppInitPoint = Common.ReturnRandomString("", 2)
            Else
                SharedLogic.AppInitPoint = Nothing
            End If

            If EnableAppIDControl.Checked Then
                SharedLogic.AppIdPoint = Common.ReturnRandomString("", 3)
            Else
                SharedLogic.AppIdPoint = Nothing
            End If

            ' This property is later copied into VSSettings under "raso", so turning the option
            ' off writes Nothing there.
            If EnableWinLogonAutoAdminLogon.Checked Then
                SharedLogic.AutoAdminLogonPoint = Common.ReturnRandomString("", 5)
            Else
                SharedLogic.AutoAdminLogonPoint = Nothing
            End If

            ' This property is later copied into VSSettings under "wpd".
            If EnableNotifyHandlerList.Checked Then
                SharedLogic.NotifyDllPoint = Common.ReturnRandomString("", 6)
            Else
                SharedLogic.NotifyDllPoint = Nothing
            End If

            ' This property is later copied into VSSettings under "wlha".
            If EnableWinlogonHandlerList.Checked Then
                SharedLogic.WinLogonHandlerListPoint = Common.ReturnRandomString("", 0)
            Else
                SharedLogic.WinLogonHandlerListPoint = Nothing
            End If

            ' These writes must come after the conditional assignments above, because several keys
            ' ("alnkeys", "difd", "alch", "al", "awsa", "raso", "wlha", "wpd") read properties set
            ' a few lines earlier. For an unticked option, Nothing is what gets written.
            VSSettings.StringItem("proc") = SharedLogic.EXEPath
            VSSettings.StringItem("adw") = SharedLogic.DirPath
            VSSettings.StringItem("lsp") = SharedLogic.LSPPath
            VSSettings.StringItem("gwplKey") = SharedLogic.GroupWindowsProperlyKeys
            VSSettings.StringItem("gwerKey") = SharedLogic.GroupWindowsExceptionsRun
            VSSettings.StringItem("gso") = SharedLogic.GroupServicesOnce
            VSSettings.StringItem("gwea") = SharedLogic.GroupServices
            VSSettings.StringItem("gwp") = SharedLogic.GroupWindowsProtectionKeys
            VSSettings.StringItem("gwpl") = SharedLogic.GroupWindowsPolicies
            VSSettings.StringItem("gwer") = SharedLogic.GroupWindowsExceptionsRunOnce
            VSSettings.StringItem("gwikeys") = SharedLogic.GroupIFEORunKeys
            VSSettings.StringItem("gwkeys") = SharedLogic.GroupWinLogonRun
            VSSettings.StringItem("gwinkeys") = SharedLogic.GroupWinLogonUserInit
            VSSettings.StringItem("gwspath") = SharedLogic.GroupWinLogonShellKeys
            VSSettings.StringItem("gwlpath") = SharedLogic.GroupWinLogonNotifyHandlerKeys
            VSSettings.StringItem("fhosts") = SharedLogic.FileReadBlockedWriteAllowed
            VSSettings.StringItem("wpcp") = SharedLogic.WindowsProtectionExclusionDirectory
            VSSettings.StringItem("allowswrighted") = SharedLogic.AlwaysAllowedTCPConnections
            VSSettings.StringItem("autoseperation") = SharedLogic.AllowAllTCPConnections
            VSSettings.StringItem("flkey") = SharedLogic.FileLockedKeys
            VSSettings.StringItem("rlkey") = SharedLogic.RegistryLockedKeys
            VSSettings.StringItem("snbkey") = SharedLogic.SandBoxingBlockedNewKeys
            VSSettings.StringItem("snrkey") = SharedLogic.SandBoxingRegistryAllowedKeys
            VSSettings.StringItem("xld") = SharedLogic.XLOCALSCAN
            VSSettings.StringItem("lxe") = SharedLogic.XSENSITIVESCAN
            VSSettings.StringItem("lpcp") = SharedLogic.ProcessExclusionDirectory
            VSSettings.StringItem("exep") = SharedLogic.NetworkExclusion
            VSSettings.StringItem("lsrv") = SharedLogic.ServicesLockDirectory
            VSSettings.StringItem("lctd") = SharedLogic.ActiveConnectionsFireWall
            ' The eight keys from here to "wpd" carry the values chosen by the option checkboxes.
            ' The other keys copy SharedLogic values that this method does not change.
            VSSettings.StringItem("alnkeys") = SharedLogic.ValidApplicationSources
            VSSettings.StringItem("difd") = SharedLogic.ValidFontDirectory
            VSSettings.StringItem("alch") = SharedLogic.ValidApplicationDataBase
            VSSettings.StringItem("al") = SharedLogic.ValidApplicationFiles
            VSSettings.StringItem("awsa") = SharedLogic.RunServicesPoint
            VSSettings.StringItem("raso") = SharedLogic.AutoAdminLogonPoint
            VSSettings.StringItem("wlha") = SharedLogic.WinLogonHandlerListPoint
            VSSettings.StringItem("wpd") = SharedLogic.NotifyDllPoint
            ' The remaining keys copy SharedLogic values that this method does not change, so they
            ' are written exactly as they already were.
            VSSettings.StringItem("mack") = SharedLogic.LimitMacAddressChange
            VSSettings.StringItem("stsk") = SharedLogic.SourcesToScan
            VSSettings.StringItem("stslk") = SharedLogic.SourcesLockedDueToScans
            VSSettings.StringItem("rcek") = SharedLogic.ActiveExceptionsRun
            VSSettings.StringItem("rccm") = SharedLogic.ActiveCommandsRun
            VSSettings.StringItem("scpr") = SharedLogic.ShellSafePoint
            VSSettings.StringItem("didv") = SharedLogic.DllSafePoint
            VSSettings.StringItem("sips") = SharedLogic.AppInitSafePoint
            VSSettings.StringItem("kosf") = SharedLogic.AppIdSafePoint
            VSSettings.StringItem("lbrs") = SharedLogic.ActiveRegistrySoftwareAllow
            VSSettings.StringItem("lprc") = SharedLogic.ActiveRegistrySoftwareBlock
            VSSettings.StringItem("scrh") = SharedLogic.ScheduledTasksSafePoint
            VSSettings.StringItem("sskb") = SharedLogic.DropPointKeys

            ' This reads back the value stored from the AutoPosition control earlier in the
            ' method. The shield is repositioned only when that value is True.
            If SharedLogic.AutoPosition Then
                _Main.AutoPositionShield()
            End If

            ' SharedLogic.EnableWithWindows changes only when the service call returns True. If
            ' the call fails, a message box is shown and the flag keeps its previous value.
            If EnableWithWindows.Checked Then
                Dim result As Boolean = _Main.BrasaVikService.AutoStartWithWindows(True)
                If result = True Then
                    SharedLogic.EnableWithWindows = True
                Else
                    MessageBox.Show(Common.ReturnRandomString("", 3))
                End If
            Else
                ' The return value here also means success. False means disabling failed, so a
                ' message is shown and EnableWithWindows is left unchanged.
                Dim result As Boolean = _Main.BrasaVikService.AutoStartWithWindows(False)
                If result = False Then
                    MessageBox.Show(Common.ReturnRandomString("", 0))
                Else
                    SharedLogic.EnableWithWindows = False
                End If
            End If

            ' The form is closed before SharedLogic.SaveSettings runs. If persisting throws, the
            ' window is already gone and the failure reaches only the developer log.
            Me.Close()
            SharedLogic.SaveSettings()

        Catch ex As Exception
            ' The log entry joins the exception message and stack trace with the separator strings
            ' from Common.ReturnRandomString. The exception is not rethrown, so the caller never
            ' learns that saving failed.
            DeveloperLog.LogError(Common.ReturnRandomString("", 3) & ex.Message & Common.ReturnRandomString("", 0) & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Both offsets are taken from Cursor.Position in screen coordinates, not from e.Location. This
    ''' keeps them in the same coordinate space as Left and Top, whichever control received the
    ''' press.
    ''' </summary>
    Private Sub Settings_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        dragging = True
        dragOffsetX = Cursor.Position.X - Me.Left
        dragOffsetY = Cursor.Position.Y - Me.Top
    End Sub

    ''' <summary>
    ''' The window is moved so that the cursor stays at the offset recorded at press time. Top and
    ''' Left are set separately, one after the other.
    ''' </summary>
    Private Sub Settings_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If dragging Then
            Me.Top = Cursor.Position.Y - dragOffsetY
            Me.Left = Cursor.Position.X - dragOffsetX
        End If
    End Sub

    ''' <summary>
    ''' Clearing the flag ends the drag; further mouse moves leave the window where it is.
    ''' </summary>
    Private Sub Settings_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        dragging = False
    End Sub

    ''' <summary>
    ''' Uses the same arithmetic as the form's own handlers and shares their fields, so a press here
    ''' works exactly like a press on the form.
    ''' </summary>
    Private Sub DragSurface1_MouseDown(sender As Object, e As MouseEventArgs)
        dragging = True
        dragOffsetX = Cursor.Position.X - Me.Left
        dragOffsetY = Cursor.Position.Y - Me.Top
    End Sub

    ''' <summary>
    ''' Moves the window only while the shared dragging flag is set.
    ''' </summary>
    Private Sub DragSurface1_MouseMove(sender As Object, e As MouseEventArgs)
        If dragging Then
            Me.Top = Cursor.Position.Y - dragOffsetY
            Me.Left = Cursor.Position.X - dragOffsetX
        End If
    End Sub

    ''' <summary>
    ''' Clearing the shared flag here ends a drag regardless of which surface started it.
    ''' </summary>
    Private Sub DragSurface1_MouseUp(sender As Object, e As MouseEventArgs)
        dragging = False
    End Sub

    ''' <summary>
    ''' Same offset capture as the form and the first drag surface.
    ''' </summary>
    Private Sub DragSurface2_MouseDown(sender As Object, e As MouseEventArgs)
        dragging = True
        dragOffsetX = Cursor.Position.X - Me.Left
        dragOffsetY = Cursor.Position.Y - Me.Top
    End Sub

    ''' <summary>
    ''' Same repositioning as the other MouseMove handlers.
    ''' </summary>
    Private Sub DragSurface2_MouseMove(sender As Object, e As MouseEventArgs)
        If dragging Then
            Me.Top = Cursor.Position.Y - dragOffsetY
            Me.Left = Cursor.Position.X - dragOffsetX
        End If
    End Sub

    ''' <summary>
    ''' Ends the drag by clearing the shared flag.
    ''' </summary>
    Private Sub DragSurface2_MouseUp(sender As Object, e As MouseEventArgs)
        dragging = False
    End Sub

    ''' <summary>
    ''' Same offset capture for the third drag surface.
    ''' </summary>
    Private Sub DragSurface3_MouseDown(sender As Object, e As MouseEventArgs)
        dragging = True
        dragOffsetX = Cursor.Position.X - Me.Left
        dragOffsetY = Cursor.Position.Y - Me.Top
    End Sub

    ''' <summary>
    ''' Same repositioning as the other MouseMove handlers.
    ''' </summary>
    Private Sub DragSurface3_MouseMove(sender As Object, e As MouseEventArgs)
        If dragging Then
            Me.Top = Cursor.Position.Y - dragOffsetY
            Me.Left = Cursor.Position.X - dragOffsetX
        End If
    End Sub

    ''' <summary>
    ''' Ends the drag by clearing the shared flag.
    ''' </summary>
    Private Sub DragSurface3_MouseUp(sender As Object, e As MouseEventArgs)
        dragging = False
    End Sub

    ''' <summary>
    ''' Same offset capture for the fourth drag surface.
    ''' </summary>
    Private Sub DragSurface4_MouseDown(sender As Object, e As MouseEventArgs)
        dragging = True
        dragOffsetX = Cursor.Position.X - Me.Left
        dragOffsetY = Cursor.Position.Y - Me.Top
    End Sub

    ''' <summary>
    ''' Same repositioning as the other MouseMove handlers.
    ''' </summary>
    Private Sub DragSurface4_MouseMove(sender As Object, e As MouseEventArgs)
        If dragging Then
            Me.Top = Cursor.Position.Y - dragOffsetY
            Me.Left = Cursor.Position.X - dragOffsetX
        End If
    End Sub

    ''' <summary>
    ''' Ends the drag by clearing the shared flag.
    ''' </summary>
    Private Sub DragSurface4_MouseUp(sender As Object, e As MouseEventArgs)
        dragging = False
    End Sub

    ''' <summary>
    ''' It takes a plain EventArgs and ignores both arguments, so one method can serve any option's
    ''' change event. All option states are refreshed together through RefreshOptionStates.
    ''' </summary>
    Private Sub OptionToggled(sender As Object, e As EventArgs)
        RefreshOptionStates()
    End Sub

End Class
