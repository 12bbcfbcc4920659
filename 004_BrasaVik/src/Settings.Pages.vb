' Switches the settings form between its monitor, general-features and file-feature pages, and
' watches live TCP connections for processes that may need network whitelisting. The three
' Show*Page methods share a pattern: record the page number in AppState.CurrentPage, highlight the
' matching nav panel, reset shared label and button text, hide unrelated controls, then bring one
' content panel to the front. DisableNavButtons is used only by the compact monitor view, where
' the monitor grid takes over the whole window. TimerTick collects connection-owning process names
' into AppState.NetworkProcesses and offers each unlisted one for the first free whitelist slot.
' The browse handlers fill those same slots from a file picker.
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Path
Imports System.Net
Imports System.Security.Principal

Partial Public Class Settings
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills dgvMonitor from the current user's log and shows it, either full-window (compact) or
    ''' inside the normal navigation layout.
    ''' </summary>
    Private Sub ShowMonitorPage()
        If AppState.CompactView Then

            pageFillsWindow = True
            DisableNavButtons()
            ' Stretches the pane from the Apps button down to the form edge. For example, a form
            ' of 800x600 with btn_Apps.Top at 40 gives a 792x556 pane, and the grid is then sized
            ' to match at the origin.
            pnl_MainPane.Size = New Size(Me.Width - 8, Me.Height - btn_Apps.Top - 4)
            pnl_MainPane.Left = btn_Apps.Left + 4
            dgvMonitor.Size = pnl_MainPane.Size
            dgvMonitor.Location = New Point(0, 0)

            btn_AccessLogging.Text = StringCipher.Decrypt("OQZfDwYR", 8)

            ' The access-logging button is shown only when its data subfolder exists and holds at
            ' least one file. The Exists check comes first because Directory.GetFiles throws on a
            ' missing directory.
            If System.IO.Directory.Exists(AppPaths.DataFolder() & StringCipher.Decrypt("J0hTBhg=", 2)) Then
                If System.IO.Directory.GetFiles(AppPaths.DataFolder() & StringCipher.Decrypt("GhtTDwgfAkIE", 3)).Length > 0 Then
                    btn_AccessLogging.Visible = True
                End If
            End If

        Else

            ' In the non-compact branch the nav buttons stay enabled, and only this branch records
            ' the page number.
            pageFillsWindow = False
            AppState.CurrentPage = 11

            ShowNavPanel()
            pnl_Nav.ForeColor = ColorTranslator.FromHtml(AppState.NavActiveForeColor)
            pnl_Nav.BackColor = ColorTranslator.FromHtml(AppState.NavActiveBackColor)
            UsrMonSubMenu.Visible = False

            ' Same exists-then-has-files guard as above, here deciding whether btn_ViewApps is
            ' offered.
            If Directory.Exists(AppPaths.DataFolder() & StringCipher.Decrypt("IwZPFhIUFw==", 8)) Then
                If Directory.GetFiles(AppPaths.DataFolder() & StringCipher.Decrypt("JhNPFhIUFw==", 1)).Length > 0 Then
                    btn_ViewApps.Visible = True
                End If
            End If

            RemoveAppDetails.Hide()

            ' The left admin panel is shown only to administrators, while the right and centre
            ' panels are shown to everyone.
            If AppState.IsAdministrator Then
                pnl_Adm_L.Show()
            End If
            pnl_Adm_R.Show()
            pnl_Adm_C.Show()

        End If

        ' Rows are cleared first so that revisiting the page does not duplicate entries.
        dgvMonitor.Rows.Clear()

        For Each entry As UserLogItem In UserLog.GetEntries(CurrentUserSid())
            dgvMonitor.Rows.Add(entry.DateTime, entry.Process, entry.Path, entry.Hash)
        Next

        ' Column 0 holds the entry's DateTime, so a descending sort puts the newest entries first.
        dgvMonitor.Sort(dgvMonitor.Columns(0), ListSortDirection.Descending)

        dgvMonitor.ClearSelection()
        CheckIfEventViewerNull.Visible = False
        lbl_UsrPolicy.Text = StringCipher.Decrypt("", 5) & AppState.UserLevel
        btn_UsrPolicy.Text = StringCipher.Decrypt("", 7)
        pnl_MainPane.BringToFront()
        pnl_MainPane.Visible = True

    End Sub
    ''' <summary>
    ''' Shows the general-features panel. It also hides the monitor-only buttons that
    ''' ShowMonitorPage may have made visible.
    ''' </summary>
    Private Sub ShowUmaPage()
        AppState.CurrentPage = 12

        ShowNavPanel()
        pnl_UMA.ForeColor = ColorTranslator.FromHtml(AppState.NavActiveForeColor)
        pnl_UMA.BackColor = ColorTranslator.FromHtml(AppState.NavActiveBackColor)
        btn_UsrPolicy.Text = StringCipher.Decrypt("CAFfAQ==", 5)
        CheckIfEventViewerNull.Visible = False
        lbl_UsrPolicy.Text = StringCipher.Decrypt("OQodFQhdBkA=", 2) & AppState.UserLevel
        UsrMonSubMenu.Visible = False
        btn_ViewApps.Visible = False
        btn_AccessLogging.Visible = False
        pnl_GeneralFeatures.BringToFront()
        RemoveAppDetails.Hide()

        If AppState.IsAdministrator Then
            pnl_Adm_L.Show()
        End If

        pnl_Adm_R.Show()
        pnl_Adm_C.Show()

        pnl_GeneralFeatures.Visible = True
        ' Focus is moved to UpAndDown once the panel is visible.
        UpAndDown.Focus()

    End Sub
    ''' <summary>
    ''' Mirrors ShowUmaPage, but for page 13, the FLA nav panel and pnl_FNC. It sets no initial
    ''' focus.
    ''' </summary>
    Private Sub ShowFlaPage()
        AppState.CurrentPage = 13

        ShowNavPanel()
        pnl_FLA.ForeColor = ColorTranslator.FromHtml(AppState.NavActiveForeColor)
        pnl_FLA.BackColor = ColorTranslator.FromHtml(AppState.NavActiveBackColor)
        btn_UsrPolicy.Text = StringCipher.Decrypt("AQZcCRQIFxM=", 3)
        CheckIfEventViewerNull.Visible = False
        lbl_UsrPolicy.Text = "User Level: " & AppState.UserLevel
        UsrMonSubMenu.Visible = False
        btn_ViewApps.Visible = False
        btn_AccessLogging.Visible = False
        pnl_FNC.BringToFront()
        RemoveAppDetails.Hide()

        If AppState.IsAdministrator Then
            pnl_Adm_L.Show()
        End If

        pnl_Adm_R.Show()
        pnl_Adm_C.Show()

        pnl_FNC.Visible = True

    End Sub
    ''' <summary>
    ''' Locks the navigation and action buttons and greys them with AppState.DisabledButtonColor, so
    ''' the compact monitor view cannot be navigated away from. All three content panels are hidden
    ''' here, and ShowMonitorPage makes pnl_MainPane visible again afterwards.
    ''' </summary>
    Private Sub DisableNavButtons()

        btn_Apps.Enabled = False
        btn_ReloadDB.Enabled = False
        btn_ReloadSettings.Enabled = False
        btn_ReloadHashDB.Enabled = False
        btn_UpdateDB.Enabled = False
        btn_TaskBar.Enabled = False
        btn_ClearLogs.Enabled = False
        btn_ClearLogs_PM.Enabled = False
        btn_ClearLogs_WF.Enabled = False
        pnl_Nav.Enabled = False
        pnl_UMA.Enabled = False
        pnl_FLA.Enabled = False
        ' Both cancel buttons are disabled, but only btn_CancelSubmission is recoloured below.
        btn_CancelSubmission.Enabled = False
        btn_CancelSubmission_PM.Enabled = False

        btn_Apps.BackColor = ColorTranslator.FromHtml(AppState.DisabledButtonColor)
        btn_ReloadDB.BackColor = ColorTranslator.FromHtml(AppState.DisabledButtonColor)
        btn_ReloadSettings.BackColor = ColorTranslator.FromHtml(AppState.DisabledButtonColor)
        btn_ReloadHashDB.BackColor = ColorTranslator.FromHtml(AppState.DisabledButtonColor)
        btn_UpdateDB.BackColor = ColorTranslator.FromHtml(AppState.DisabledButtonColor)
        btn_TaskBar.BackColor = ColorTranslator.FromHtml(AppState.DisabledButtonColor)
        btn_ClearLogs.BackColor = ColorTranslator.FromHtml(AppState.DisabledButtonColor)
        btn_ClearLogs_PM.BackColor = ColorTranslator.FromHtml(AppState.DisabledButtonColor)
        btn_ClearLogs_WF.BackColor = ColorTranslator.FromHtml(AppState.DisabledButtonColor)
        btn_CancelSubmission.BackColor = ColorTranslator.FromHtml(AppState.DisabledButtonColor)
        pnl_Nav.BackColor = ColorTranslator.FromHtml(AppState.DisabledButtonColor)
        pnl_UMA.BackColor = ColorTranslator.FromHtml(AppState.DisabledButtonColor)
        pnl_FLA.BackColor = ColorTranslator.FromHtml(AppState.DisabledButtonColor)

        ' These buttons are hidden rather than disabled, so they take no space in the compact
        ' view.
        btn_MAL_AUDIT.Visible = False
        btn_SUSPCTED_APTS.Visible = False
        btn_MAL_ACTIV.Visible = False
        btn_INSECUREPROTOCOL.Visible = False
        btn_REMOTECODEEXECUTION.Visible = False
        btn_APP_RECON.Visible = False
        btn_WEB_ATK.Visible = False
        btn_SCRIPT_ATK.Visible = False
        btn_FILE_SYSTEM_ATK.Visible = False
        btn_ADS.Visible = False
        pnl_MainPane.Visible = False
        pnl_GeneralFeatures.Visible = False
        pnl_FNC.Visible = False

    End Sub
    ''' <summary>
    ''' Runs on a timer and has two phases. The first gathers process names that own TCP
    ''' connections. The second, once the form has a window handle, asks the user about each
    ''' collected name that is not yet whitelisted.
    ''' </summary>
    Private Sub TimerTick(ByVal sender As Object, ByVal e As System.EventArgs)

        Try
            Dim connections = New TCPConnections
            ' Each connection's owner is looked up by PID. If a process has exited or cannot be
            ' read, the exception jumps to the Catch block and the rest of this tick is skipped.
            For Each j In connections.GetAllConnections
                Dim ip = New IPAddress(j.localAddress).ToString
                Dim pcname = System.Diagnostics.Process.GetProcessById(j.PID).ProcessName.ToLower

                ' A name is collected only if the local address differs from one fixed value, the
                ' PID is neither 0 nor 4, and the name is not in a fixed exclusion list. Because
                ' the list is appended to on every tick, the same name can appear many times.
                If Not ip = StringCipher.Decrypt("UBJI", 8) And Not (j.PID = 0 Or j.PID = 4 Or pcname = StringCipher.Decrypt("JBlTDgg=", 8) Or pcname = StringCipher.Decrypt("BAFfDAQ=", 7) Or pcname = StringCipher.Decrypt("BjlT", 0) Or pcname = StringCipher.Decrypt("VywYAxU3DAQ=", 7) Or pcname = StringCipher.Decrypt("FQZUAw==", 1) Or pcname = StringCipher.Decrypt("IzczVA==", 0) Or pcname = StringCipher.Decrypt("JhlLGxg=", 3) Or pcname = StringCipher.Decrypt("KCpf", 0) Or pcname = StringCipher.Decrypt("FQZUAw==", 7) Or pcname = StringCipher.Decrypt("JxxPEg==", 5) Or pcname = StringCipher.Decrypt("KxxUEQ==", 0) Or pcname = StringCipher.Decrypt("JwZPFg==", 7) Or pcname = StringCipher.Decrypt("JxNbFg==", 6) Or pcname = StringCipher.Decrypt("JBtTGw==", 2) Or pcname = StringCipher.Decrypt("JxNbEw==", 4)) Then
                    AppState.NetworkProcesses.Add(pcname.ToLower)
                End If
            Next

            ' Prompts are shown only when the form has a window handle, so MessageBox calls are
            ' not made before the form exists.
            If Me.IsHandleCreated Then

                ' Holds the previously handled name. It starts as Nothing, so the first name is
                ' never skipped as a repeat.
                Dim old As String = Nothing

                For Each x As String In AppState.NetworkProcesses

                    ' The Not(... <> ...) chain means: skip x if it equals the previous name, any
                    ' built-in or extra whitelist entry, or the current text of any of the eight
                    ' whitelist boxes. It is also skipped if it contains a fixed substring. Only
                    ' adjacent repeats are caught by old, but a name accepted earlier is then in a
                    ' box and is skipped that way.
                    If Not (x <> old And x <> AppState.BuiltInNetWhitelist01 And x <> AppState.BuiltInNetWhitelist02 And x <> AppState.BuiltInNetWhitelist03 And x <> AppState.BuiltInNetWhitelist04 And x <> AppState.BuiltInNetWhitelist05 And x <> AppState.BuiltInNetWhitelist06 And x <> AppState.BuiltInNetWhitelist07 And x <> AppState.BuiltInNetWhitelist08 And x <> AppState.BuiltInNetWhitelist09 And x <> AppState.BuiltInNetWhitelist10 And x <> AppState.BuiltInNetWhitelist11 And x <> AppState.BuiltInNetWhitelist12 And x <> pth_WL_SCR_D.Text And x <> pth_WL_SYS_D.Text And x <> pth_WL_NET_D.Text And x <> pth_WL_SP_D.Text And x <> pth_WL_APT_D.Text And x <> pth_WL_WEB_CL_D.Text And x <> pth_WL_WEB_S_D.Text And x <> pth_WL_WEB_P_D.Text And x <> AppState.ExtraNetWhitelist01 And x <> AppState.ExtraNetWhitelist02 And x <> AppState.ExtraNetWhitelist03 And x <> AppState.ExtraNetWhitelist04 And x <> AppState.ExtraNetWhitelist05 And x <> AppState.ExtraNetWhitelist06 And x <> AppState.ExtraNetWhitelist07 And x <> AppState.ExtraNetWhitelist08 And x <> AppState.ExtraNetWhitelist09 And x <> AppState.ExtraNetWhitelist10 And x <> AppState.ExtraNetWhitelist11 And x <> AppState.ExtraNetWhitelist12 And x <> AppState.ExtraNetWhitelist13 And x <> AppState.ExtraNetWhitelist14) _
                        OrElse (x.ToLower).Contains(StringCipher.Decrypt("HhNPFhIUFw==", 2)) Then
                        Continue For
                    End If

                    ' The process name is shown in upper case in both the message and the caption.
                    Dim result = MessageBox.Show(StringCipher.Decrypt("FQZUAw==", 1) & x.ToUpper & StringCipher.Decrypt("FQZUAw==", 1), StringCipher.Decrypt("JBlfBxRVFxwRUlM=", 8) & x.ToUpper & StringCipher.Decrypt("HjlfDBYW", 0), MessageBoxButtons.YesNo)

                    If result = DialogResult.Yes Then

                        ' Yes puts the name in the first empty box, checked in the order SCR, SYS,
                        ' NET, SP, APT, WEB_CL, WEB_S, WEB_P, and mirrors it into the matching
                        ' AppState field. For example, with SCR and SYS filled, the name lands in
                        ' NET.
                        If pth_WL_SCR_D.Text = "" Then
                            pth_WL_SCR_D.Text = x
                            AppState.CustomWhitelistScr = x
                        ElseIf pth_WL_SYS_D.Text = "" Then
                            pth_WL_SYS_D.Text = x
                            AppState.CustomWhitelistSys = x
                        ElseIf pth_WL_NET_D.Text = "" Then
                            pth_WL_NET_D.Text = x
                            AppState.CustomWhitelistNet = x
                        ElseIf pth_WL_SP_D.Text = "" Then
                            pth_WL_SP_D.Text = x
                            AppState.CustomWhitelistSp = x
                        ElseIf pth_WL_APT_D.Text = "" Then
                            pth_WL_APT_D.Text = x
                            AppState.CustomWhitelistApt = x
                        ElseIf pth_WL_WEB_CL_D.Text = "" Then
                            pth_WL_WEB_CL_D.Text = x
                            AppState.CustomWhitelistWebCl = x
                        ElseIf pth_WL_WEB_S_D.Text = "" Then
                            pth_WL_WEB_S_D.Text = x
                            AppState.CustomWhitelistWebS = x
                        ElseIf pth_WL_WEB_P_D.Text = "" Then
                            pth_WL_WEB_P_D.Text = x
                            AppState.CustomWhitelistWebP = x
                        Else
                            ' All eight slots are full, so the name is not stored and a message is
                            ' shown instead.
                            MsgBox(StringCipher.Decrypt("OB1CBRgfDB8EUxQQExsVXRQQExtTBkINFQdZVQEc", 7))
                        End If

                    End If
                    ' The name is updated even when it was skipped or declined, so an identical
                    ' name right after it is not asked about twice.
                    old = x
                Next

                ' This closing message appears once per tick whenever the handle exists, even if
                ' no prompt was shown.
                MessageBox.Show(StringCipher.Decrypt("OB1CBRgfDB8EUxQdHVMDFQIGGlURUwkCBh1VHAVZVQ==", 6))
            End If

        Catch ex As Exception
            ' Errors are logged with their message and stack trace and are not shown to the user.
            DeveloperLog.LogError(StringCipher.Decrypt("JxxLEl8=", 3) + ex.Message + StringCipher.Decrypt("HjlLEkk=", 8) + ex.StackTrace)
        End Try

    End Sub
    ''' <summary>
    ''' Lets the user pick a file for the SCR whitelist slot. Only the file name without extension
    ''' is kept, because TimerTick compares the slot text with bare process names.
    ''' </summary>
    Private Sub btn_WL_SCR_D_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        Using ofd = New OpenFileDialog

            With ofd
                .Title = StringCipher.Decrypt("ThgHEA==", 2)
                .InitialDirectory = StringCipher.Decrypt("JxtbE1MNFw==", 3)
                .Filter = StringCipher.Decrypt("JxtbE1ML", 3)
                ' FilterIndex is 1-based, so 2 preselects the second pattern in the Filter string.
                .FilterIndex = 2
                .RestoreDirectory = True
            End With

            ' Any result other than Cancel is taken as a selection, and the Using block disposes
            ' the dialog afterwards.
            If ofd.ShowDialog <> DialogResult.Cancel Then
                pth_WL_SCR_D.Text = GetFileNameWithoutExtension(ofd.FileName)
            End If
        End Using

    End Sub
    ''' <summary>
    ''' Same as the SCR handler, but it fills the SYS slot and starts in a different directory.
    ''' </summary>
    Private Sub btn_WL_SYS_D_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        Using ofd = New OpenFileDialog

            With ofd
                .Title = StringCipher.Decrypt("ThgHEA==", 2)
                .InitialDirectory = StringCipher.Decrypt("JxpcAg==", 0)
                .Filter = StringCipher.Decrypt("JxtbE1ML", 3)
                .FilterIndex = 2
                .RestoreDirectory = True
            End With

            If ofd.ShowDialog <> DialogResult.Cancel Then
                pth_WL_SYS_D.Text = GetFileNameWithoutExtension(ofd.FileName)
            End If
        End Using

    End Sub
    ''' <summary>
    ''' Same pattern for the NET slot, with its own start directory and filter. Unlike TimerTick,
    ''' these handlers do not update the AppState whitelist fields.
    ''' </summary>
    Private Sub btn_WL_NET_D_Click(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

        Using ofd = New OpenFileDialog

            With ofd
                .Title = StringCipher.Decrypt("ThgHEA==", 2)
                .InitialDirectory = StringCipher.Decrypt("JxhbDBJVBBxK", 1)
                .Filter = StringCipher.Decrypt("JxtbE1MGDBI=", 5)
                .FilterIndex = 2
                .RestoreDirectory = True
            End With

            If ofd.ShowDialog <> DialogResult.Cancel Then
                pth_WL_NET_D.Text = GetFileNameWithoutExtension(ofd.FileName)
            End If
        End Using

    End Sub

End Class
