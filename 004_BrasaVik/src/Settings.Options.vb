' Event handlers for the settings form's option controls. Folder pickers write a chosen path into
' a label, and a slider sets the mini prompt's opacity while it is open. Buttons reset the
' configuration, back up or restore the settings and protected-files stores, and check-box changes
' are passed to one update routine per option. Work that copies files or resets settings runs
' between _Main.OpenMiniPrompt and _Main.CloseMiniPrompt. Backups copy the live stores into
' VariablesSD.BrasaVikDirectory, while restores copy a user-picked file over the live location and
' then either restart the app or reload settings.
Imports System.IO

Partial Public Class Settings
    Inherits Form

    ''' <summary>
    ''' Only an OK result changes the label, so cancelling leaves the previous path text in place;
    ''' the Using block disposes the dialog once it closes.
    ''' </summary>
    Private Sub btnBrasaVikDirectory_Click(sender As Object, e As EventArgs)
        Using dialog As FolderBrowserDialog = New FolderBrowserDialog()
            dialog.Description = ""
            ' Rooting the browser at MyComputer lets the user pick a folder on any drive rather
            ' than only under a user folder.
            dialog.RootFolder = Environment.SpecialFolder.MyComputer
            Dim result As DialogResult = dialog.ShowDialog()
            If result = DialogResult.OK Then
                lblBrasaVikDirectory.Text = dialog.SelectedPath
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Uses the same folder-picker flow as the directory button above, storing a folder path into
    ''' lblColorScheme.
    ''' </summary>
    Private Sub btnColorScheme_Click(sender As Object, e As EventArgs)
        Using dialog As FolderBrowserDialog = New FolderBrowserDialog()
            dialog.Description = ""
            dialog.RootFolder = Environment.SpecialFolder.MyComputer
            Dim result As DialogResult = dialog.ShowDialog()
            If result = DialogResult.OK Then
                lblColorScheme.Text = dialog.SelectedPath
            End If
        End Using
    End Sub

    Private Sub btnMiniPromptImageDirectory_Click(sender As Object, e As EventArgs)
        Using dialog As FolderBrowserDialog = New FolderBrowserDialog()
            dialog.Description = ""
            dialog.RootFolder = Environment.SpecialFolder.MyComputer
            Dim result As DialogResult = dialog.ShowDialog()
            If result = DialogResult.OK Then
                lblMiniPromptImageDirectory.Text = dialog.SelectedPath
            End If
        End Using
    End Sub

    Private Sub sldMiniPromptOpacity_Scroll(sender As Object, e As EventArgs)
        ' VB's / operator yields a Double, so a slider value of 75 becomes 0.75, the 0.0 to 1.0
        ' range Form.Opacity expects, rather than being truncated to 0; if no mini prompt is open,
        ' nothing happens.
        If _Main.MiniPromptForm IsNot Nothing Then _Main.MiniPromptForm.Opacity = sldMiniPromptOpacity.Value / 100
    End Sub

    Private Sub llblHowToColor_Click(sender As Object, e As EventArgs)
        Try
            ' A failure to launch is not shown to the user; its message and stack trace go to
            ' DeveloperLog instead.
            Process.Start("")
        Catch ex As Exception
            DeveloperLog.LogError("" & ex.Message & "" & ex.StackTrace)
        End Try
    End Sub

    Private Sub btnResetConfig_Click(sender As Object, e As EventArgs)
        Try
            ' The form hides first and the mini prompt covers the reset. Autostart with Windows is
            ' turned on before VSSettings.Reset runs, and the form closes only after the prompt is
            ' dismissed. If any step throws, the remaining steps are skipped and the exception is
            ' only logged.
            If MessageBox.Show("", "", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                Me.Hide()
                _Main.OpenMiniPrompt("", Nothing, 0, False)
                _Main.BrasaVikService.AutoStartWithWindows(True)
                VSSettings.Reset()
                _Main.CloseMiniPrompt()
                Me.Close()
            End If
        Catch ex As Exception
            DeveloperLog.LogError("" & ex.Message & "" & ex.StackTrace)
        End Try
    End Sub

    Private Sub btnClearScanHistory_Click(sender As Object, e As EventArgs)
        Try
            If MessageBox.Show("", "", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                ' With no scan-history password set, this runs the same sequence as the reset
                ' button; otherwise control passes to _Main.OpenPassword and this handler does
                ' nothing more.
                If Globals.ScanHistoryPassword = "" Then
                    Me.Hide()
                    _Main.OpenMiniPrompt("", Nothing, 0, False)
                    _Main.BrasaVikService.AutoStartWithWindows(True)
                    VSSettings.Reset()
                    _Main.CloseMiniPrompt()
                    Me.Close()
                Else
                    _Main.OpenPassword("")
                End If
            End If
        Catch ex As Exception
            DeveloperLog.LogError("" & ex.Message & "" & ex.StackTrace)
        End Try
    End Sub

    Private Sub BackupSettings_Click(sender As Object, e As EventArgs)
        Dim BackupPath As String
        Dim VSSettingsPath As String = Variables.GetVSSettingsLocation()
        ' The backup target has a fixed file name inside VariablesSD.BrasaVikDirectory, so each
        ' backup replaces the previous one.
        BackupPath = VariablesSD.BrasaVikDirectory + "\VSSettings.xml"

        ' Replacing an existing backup needs a Yes; when no backup exists yet, the copy runs
        ' without asking.
        If File.Exists(BackupPath) Then
            If (MessageBox.Show("", "", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) <> DialogResult.Yes) Then
                Return
            End If
            _Main.OpenMiniPrompt("", Nothing, 0, False)
            ' CreateBackupDirectory is called before each copy, and File.Copy with True overwrites
            ' the target. This block has no Try, so a failed copy propagates and CloseMiniPrompt
            ' is not reached.
            CreateBackupDirectory()
            File.Copy(VSSettingsPath, BackupPath, True)
            _Main.CloseMiniPrompt()
        Else
            _Main.OpenMiniPrompt("", Nothing, 0, False)
            CreateBackupDirectory()
            File.Copy(VSSettingsPath, BackupPath, True)
            _Main.CloseMiniPrompt()
            Return
        End If


    End Sub

    Private Sub BackupVSProtectedFiles_Click(sender As Object, e As EventArgs)
        Dim BackupPath As String
        Dim VSProtectedFilesPath As String = Variables.GetVSProtectedFilesPath()
        ' Follows the same flow as the settings backup, using the fixed target name
        ' VSProtectedFiles.db.
        BackupPath = VariablesSD.BrasaVikDirectory + "\VSProtectedFiles.db"

        If File.Exists(BackupPath) Then
            If (MessageBox.Show("", "", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) <> DialogResult.Yes) Then
                Return
            End If
            _Main.OpenMiniPrompt("", Nothing, 0, False)
            CreateBackupDirectory()
            File.Copy(VSProtectedFilesPath, BackupPath, True)
            _Main.CloseMiniPrompt()
        Else
            _Main.OpenMiniPrompt("", Nothing, 0, False)
            CreateBackupDirectory()
            File.Copy(VSProtectedFilesPath, BackupPath, True)
            _Main.CloseMiniPrompt()
            Return
        End If

    End Sub

    Private Sub btnRestoreSettings_Click(sender As Object, e As EventArgs)
        Using ImportSettings As OpenFileDialog = New OpenFileDialog()
            ImportSettings.Title = ""
            ImportSettings.InitialDirectory = VariablesSD.BrasaVikDirectory
            ' The filter lists only files named exactly VSSettings.xml, so the dialog offers
            ' nothing else by default.
            ImportSettings.Filter = "BrasaVik Settings(VSSettings.xml)|VSSettings.xml"
            ImportSettings.FilterIndex = 2
            ImportSettings.RestoreDirectory = True
            ' Only Cancel returns early; any other dialog result goes on to the overwrite check
            ' and the copy.
            If ImportSettings.ShowDialog() = DialogResult.Cancel Then
                Return
            End If
            Dim Path = System.IO.Path.GetFullPath(ImportSettings.FileName)
            Dim VSSettingsPath As String = Variables.GetVSSettingsLocation()
            ' The overwrite confirmation is asked only when a live settings file already exists,
            ' because AndAlso skips the message box otherwise.
            If File.Exists(VSSettingsPath) AndAlso MessageBox.Show("", "", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) <> DialogResult.Yes Then
                Return
            End If
            Me.Hide()

            ' When the suffix check passes, the file is copied over the live settings at once;
            ' otherwise a second Yes is needed. Either path calls VariablesSD.AppRestart before
            ' the final message box. Me.Close runs even if that second confirmation is declined.
            If Path.EndsWith("") Then
                File.Copy(Path, VSSettingsPath, True)
                VariablesSD.AppRestart()
                MsgBox("")
            Else
                If (MessageBox.Show("", "", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes) Then
                    File.Copy(Path, VSSettingsPath, True)
                    VariablesSD.AppRestart()
                    MsgBox("")
                End If
            End If
            Me.Close()

        End Using
    End Sub

    Private Sub btnRestoreVSProtectedFiles_Click(sender As Object, e As EventArgs)
        Using ImportProtectedFiles As OpenFileDialog = New OpenFileDialog()
            ImportProtectedFiles.Title = ""
            ImportProtectedFiles.InitialDirectory = VariablesSD.BrasaVikDirectory
            ' The filter lists only files named exactly VSProtectedFiles.db.
            ImportProtectedFiles.Filter = "BrasaVik Protected Files(VSProtectedFiles.db)|VSProtectedFiles.db"
            ImportProtectedFiles.FilterIndex = 2
            ImportProtectedFiles.RestoreDirectory = True
            If ImportProtectedFiles.ShowDialog() = DialogResult.Cancel Then
                Return
            End If
            Dim Path = System.IO.Path.GetFullPath(ImportProtectedFiles.FileName)
            Dim VSProtectedFilesPath As String = Variables.GetVSProtectedFilesPath()
            ' As with settings restore, the overwrite prompt appears only when a live
            ' protected-files store already exists.
            If File.Exists(VSProtectedFilesPath) AndAlso MessageBox.Show("", "", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) <> DialogResult.Yes Then
                Return
            End If
            Me.Hide()

            ' Unlike settings restore, this does not restart the app. After the copy, the Windows
            ' autostart state is reapplied from a VSSettings boolean, then LoadSettings and
            ' Globals.RefreshProtectedFiles run, all while the mini prompt shows.
            If Path.EndsWith("") Then
                Me.Hide()
                _Main.OpenMiniPrompt("", Nothing, 0, False)
                File.Copy(Path, VSProtectedFilesPath, True)
                If VSSettings.BooleanItem("") Then
                    _Main.BrasaVikService.AutoStartWithWindows(True)
                Else
                    _Main.BrasaVikService.AutoStartWithWindows(False)
                End If
                LoadSettings()
                Globals.RefreshProtectedFiles()
                _Main.CloseMiniPrompt()
            Else
                ' Declining here returns with the form already hidden, without reaching Me.Close.
                If (MessageBox.Show("", "", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) <> DialogResult.Yes) Then
                    Return
                End If
                Me.Hide()
                _Main.OpenMiniPrompt("", Nothing, 0, False)
                File.Copy(Path, VSProtectedFilesPath, True)
                If VSSettings.BooleanItem("") Then
                    _Main.BrasaVikService.AutoStartWithWindows(True)
                Else
                    _Main.BrasaVikService.AutoStartWithWindows(False)
                End If
                LoadSettings()
                Globals.RefreshProtectedFiles()
                _Main.CloseMiniPrompt()
            End If
            Me.Close()

        End Using
    End Sub

#Region "Change Labels"

    ''' <summary>
    ''' Gives each of the thirteen option check boxes the background colour in Globals.ForeColour,
    ''' parsed by ColorTranslator.FromHtml, which reads HTML colour strings such as #RRGGBB.
    ''' </summary>
    Private Sub ChangeLabels()
        rcbScan.BackColor = ColorTranslator.FromHtml(Globals.ForeColour)
        rcbLog.BackColor = ColorTranslator.FromHtml(Globals.ForeColour)
        rcbIncludeEMAILS.BackColor = ColorTranslator.FromHtml(Globals.ForeColour)
        rcbIncludeRunningProcesses.BackColor = ColorTranslator.FromHtml(Globals.ForeColour)
        rcbCheckBrasaVikScan.BackColor = ColorTranslator.FromHtml(Globals.ForeColour)
        rcbCheckVirusTotalScan.BackColor = ColorTranslator.FromHtml(Globals.ForeColour)
        rcbScanforNewFiles.BackColor = ColorTranslator.FromHtml(Globals.ForeColour)
        rcbScanforChangedFiles.BackColor = ColorTranslator.FromHtml(Globals.ForeColour)
        rcbScanforAutoStartEntries.BackColor = ColorTranslator.FromHtml(Globals.ForeColour)
        rcbExcludeMicrosoftSigendAutoStartEntries.BackColor = ColorTranslator.FromHtml(Globals.ForeColour)
        rcbVerifyWithVirusTotal.BackColor = ColorTranslator.FromHtml(Globals.ForeColour)
        rcbStartBrasaVikWithWindows.BackColor = ColorTranslator.FromHtml(Globals.ForeColour)
        rcbDisableBrasaVik.BackColor = ColorTranslator.FromHtml(Globals.ForeColour)
    End Sub

    ''' <summary>
    ''' Each CheckedChanged handler in this region runs the single update routine for its option, so
    ''' every toggle takes effect immediately rather than waiting for a save step.
    ''' </summary>
    Private Sub rcbScan_CheckedChanged(sender As Object, e As EventArgs)
        UpdateScan()
    End Sub

    Private Sub rcbLog_CheckedChanged(sender As Object, e As EventArgs)
        UpdateLog()
    End Sub

    ''' <summary>
    ''' This handler alone makes two calls, running RefreshScanOptions before UpdateIncludeEMAILS.
    ''' </summary>
    Private Sub rcbIncludeEMAILS_CheckedChanged(sender As Object, e As EventArgs)
        RefreshScanOptions()
        UpdateIncludeEMAILS()
    End Sub

    Private Sub rcbIncludeRunningProcesses_CheckedChanged(sender As Object, e As EventArgs)
        UpdateIncludeRunningProcesses()
    End Sub

    Private Sub rcbCheckBrasaVikScan_CheckedChanged(sender As Object, e As EventArgs)
        UpdateCheckBrasaVikScan()
    End Sub

    Private Sub rcbCheckVirusTotalScan_CheckedChanged(sender As Object, e As EventArgs)
        UpdateCheckVirusTotalScan()
    End Sub

    Private Sub rcbScanforNewFiles_CheckedChanged(sender As Object, e As EventArgs)
        UpdateScanforNewFiles()
    End Sub

    Private Sub rcbScanforChangedFiles_CheckedChanged(sender As Object, e As EventArgs)
        UpdateScanforChangedFiles()
    End Sub

    Private Sub rcbScanforAutoStartEntries_CheckedChanged(sender As Object, e As EventArgs)
        UpdateScanforAutoStartEntries()
    End Sub

    Private Sub rcbExcludeMicrosoftSigendAutoStartEntries_CheckedChanged(sender As Object, e As EventArgs)
        UpdateExcludeMicrosoftSigendAutoStartEntries()
    End Sub

    ''' <summary>
    ''' The check box only triggers UpdateStartBrasaVikWithWindows here; the restore and reset
    ''' handlers call _Main.BrasaVikService.AutoStartWithWindows directly instead.
    ''' </summary>
    Private Sub rcbStartBrasaVikWithWindows_CheckedChanged(sender As Object, e As EventArgs)
        UpdateStartBrasaVikWithWindows()
    End Sub

    Private Sub rcbVerifyWithVirusTotal_CheckedChanged(sender As Object, e As EventArgs)
        UpdateVerifyWithVirusTotal()
    End Sub

    Private Sub rcbDisableBrasaVik_CheckedChanged(sender As Object, e As EventArgs)
        UpdateDisableBrasaVik()
    End Sub

#End Region

End Class
