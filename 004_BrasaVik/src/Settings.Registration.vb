' A settings form that handles watch-folder and exclusion lists, product registration and
' restoring quarantined files. Picker handlers show an open-file dialog and copy only the chosen
' file's name, without folder or extension, into a text box. The save and reset handlers copy text
' box contents into AppState and persist them through VSSettings. Registration input can come from
' pressing Enter in either registration box or from a button, and all three routes call
' register(), which checks the details through Utilities and then updates _Main's mode. The grid's
' MouseDown handler stores the last hit test in hti, and the restore handler reads the row from
' it, so a click on the grid must come before that menu action.
Imports System.IO
Imports System.Resources
Imports System.ServiceProcess
Imports System.Threading.Thread
Imports System.Web.Script.Serialization
Imports Microsoft.SqlServer.Server

Partial Public Class Settings
    Inherits System.Windows.Forms.Form

#Region "  Declarations  "

    ''' <summary>
    ''' Hit-test result from the latest left or right click on FileInfoGridView. It is Nothing until
    ''' the first click and is overwritten on every left or right click, including clicks outside
    ''' any row.
    ''' </summary>
    Dim hti As DataGridView.HitTestInfo

#End Region

#Region "  Functions  "

    ''' <summary>
    ''' Only a result other than Cancel changes the text box, so the old text stays if the user
    ''' cancels. For example, C:\lists\a.txt becomes "a".
    ''' </summary>
    Private Sub WatchFoldersMethod(sender As Object, o As MouseEventArgs)

        'obtain user's file selection
        Using dialog As New OpenFileDialog
            dialog.Title = "Select File To Scan"
            dialog.InitialDirectory = "C:"
            dialog.Filter = "Text Documents (*.txt)|*.txt"
            dialog.FilterIndex = 2
            ' RestoreDirectory makes the dialog put the process's current directory back after it
            ' closes.
            dialog.RestoreDirectory = True

            If dialog.ShowDialog <> System.Windows.Forms.DialogResult.Cancel Then
                Me.WatchFolderPathTextBox.Text = IO.Path.GetFileNameWithoutExtension(dialog.FileName)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Same dialog pattern as WatchFoldersMethod, but the name goes into ExcludeFilePathTextBox.
    ''' </summary>
    Private Sub ExcludeFileMethod(sender As Object, o As MouseEventArgs)
        Using dialog As New OpenFileDialog
            dialog.Title = "Select File To Scan"
            dialog.InitialDirectory = "C:"
            dialog.Filter = "Text Documents (*.txt)|*.txt"
            dialog.FilterIndex = 2
            dialog.RestoreDirectory = True

            If dialog.ShowDialog <> System.Windows.Forms.DialogResult.Cancel Then
                Me.ExcludeFilePathTextBox.Text = IO.Path.GetFileNameWithoutExtension(dialog.FileName)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Picks an executable, starting in System32. C:\Windows\System32\notepad.exe yields "notepad"
    ''' in ExcludeProcessPathTextBox.
    ''' </summary>
    Private Sub ExcludeProcessMethod(sender As Object, o As MouseEventArgs)

        Using dialog As New OpenFileDialog
            dialog.Title = "Select Process To Scan"
            dialog.InitialDirectory = "C:\Windows\System32"
            dialog.Filter = "Executable Binaries (*.exe)|*.exe"
            dialog.FilterIndex = 2
            dialog.RestoreDirectory = True

            If dialog.ShowDialog <> System.Windows.Forms.DialogResult.Cancel Then
                Me.ExcludeProcessPathTextBox.Text = IO.Path.GetFileNameWithoutExtension(dialog.FileName)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Same pattern, filling SelectedFileTextBox with the chosen file's bare name.
    ''' </summary>
    Private Sub SelectFileMethod(sender As Object, o As MouseEventArgs)

        Using dialog As New OpenFileDialog
            dialog.Title = ""
            dialog.InitialDirectory = ""
            dialog.Filter = ""
            dialog.FilterIndex = 2
            dialog.RestoreDirectory = True

            If dialog.ShowDialog <> System.Windows.Forms.DialogResult.Cancel Then
                Me.SelectedFileTextBox.Text = IO.Path.GetFileNameWithoutExtension(dialog.FileName)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Same pattern, filling SelectedProcessTextBox with the chosen file's bare name.
    ''' </summary>
    Private Sub SelectProcessMethod(sender As Object, o As MouseEventArgs)

        Using dialog As New OpenFileDialog
            dialog.Title = ""
            dialog.InitialDirectory = ""
            dialog.Filter = ""
            dialog.FilterIndex = 2
            dialog.RestoreDirectory = True

            If dialog.ShowDialog <> System.Windows.Forms.DialogResult.Cancel Then
                Me.SelectedProcessTextBox.Text = IO.Path.GetFileNameWithoutExtension(dialog.FileName)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Saving only happens when ExcludeFilesTextBox and WatchFoldersTextBox hold identical text;
    ''' otherwise just the changed warning shows. The final check runs on every path.
    ''' </summary>
    Private Sub SaveExclusions_Click(sender As Object, e As EventArgs)

        If Me.ExcludeFilesTextBox.Text = Me.WatchFoldersTextBox.Text Then
            If Me.WatchFoldersTextBox.Text = String.Empty Then
                'avoid save stale control box text
                Me.WatchFoldersTextBox.Text = Nothing
            End If

            'display save confirmation
            If Me.ExcludeProcessesTextBox.Text = String.Empty And Me.WatchFoldersTextBox.Text <> Nothing Then

                ' VB string comparison treats Nothing and "" as equal, so this branch means the
                ' processes box is empty while the watch folder box has text. Nothing is saved
                ' here.
                Me.WarningLabel.Text = "use none to save aplication list"
                Me.WarningLabel.Show()
                Exit Sub

            Else
                'set local variables
                AppState.Exclusions = Me.WatchFoldersTextBox.Text
                ' The watch folder text becomes Exclusions and the processes text becomes
                ' Watcherlist, and both are persisted straight away.
                AppState.Watcherlist = Me.ExcludeProcessesTextBox.Text
                VSSettings.StringItem("Exclusions") = AppState.Exclusions
                VSSettings.StringItem("Watcherlist") = AppState.Watcherlist

                'show progress & confirm save
                If AppState.Exclusions = Nothing Then
                    ' Nothing also equals an empty string, so an empty watch folder box lands here
                    ' and hides ApplyForOtherUserBtn.
                    Me.WarningLabel.Text = "watchfolder list is empty!"
                    Me.WarningLabel.Show()
                    Me.Refresh()
                    ApplyForOtherUserBtn.Hide()
                Else
                    Me.WarningLabel.Text = "custom settings restored!"
                    Me.WarningLabel.Show()
                    VSSettings.StringItem("Exclusions") = AppState.Exclusions
                    VSSettings.StringItem("Watcherlist") = AppState.Watcherlist
                    Me.Refresh()
                End If
            End If

        Else
            Me.WarningLabel.Text = "watchfolder list has changed!"
            Me.WarningLabel.Show()
        End If

        ' This also runs after the mismatch branch, where Exclusions still holds its earlier
        ' value. In that case the button can appear even though nothing was saved.
        If AppState.Exclusions <> Nothing Then
            ApplyForOtherUserBtn.Show()
        End If

    End Sub

    ''' <summary>
    ''' Clears all three boxes, both AppState lists and their stored settings, then hides
    ''' ApplyForOtherUserBtn. Afterwards a save with empty boxes takes the "empty" path.
    ''' </summary>
    Private Sub DefaultSettingUsingTextbox(sender As Object, e As EventArgs)

        WatchFoldersTextBox.Text = Nothing
        ExcludeFilesTextBox.Text = Nothing
        ExcludeProcessesTextBox.Text = Nothing
        AppState.Exclusions = Nothing
        AppState.Watcherlist = Nothing
        VSSettings.StringItem("Exclusions") = AppState.Exclusions
        VSSettings.StringItem("Watcherlist") = AppState.Watcherlist
        WarningLabel.Text = "all settings reset!"
        WarningLabel.Show()
        ApplyForOtherUserBtn.Hide()
        Refresh()

    End Sub

    Private Sub RegistrationBoxChangedMethod(sender As Object, e As EventArgs)
        ' Any 29-character text containing at least one dash counts as a full code, for example
        ' five groups of five characters joined by four dashes. Shorter or dashless text changes
        ' nothing.
        If RegistrationBox.Text.Length = 29 And RegistrationBox.Text.Contains("-") Then

            RegistrationStatusLabel.Text = "please wait"
            RegistrationKeyBox.Enabled = False
            AppState.RegInfo = RegistrationBox.Text
            ' The key box is disabled and RegKey is blanked, because register() supplies its own
            ' key for this input form.
            AppState.RegKey = ""
        End If
    End Sub

    Private Sub returnUsingEvents(ByVal m As Object, ByVal o As KeyEventArgs) Handles _
        RegistrationBox.KeyDown
        ' The same 29-character test gates Enter here. SuppressKeyPress keeps the Enter key from
        ' reaching the text box.
        If o.KeyCode = Keys.Enter And RegistrationBox.Text.Length = 29 And RegistrationBox.Text.Contains("-") Then

            'pass message & process regkey
            o.SuppressKeyPress = True
            register()
        End If
    End Sub

    ''' <summary>
    ''' Unlike the registration box, Enter in the key box registers without any length check.
    ''' </summary>
    Private Sub _return(ByVal m As Object, ByVal o As KeyEventArgs) Handles RegistrationKeyBox.KeyDown
        If o.KeyCode = Keys.Enter Then

            'pass message & process regkey
            o.SuppressKeyPress = True
            register()
        End If
    End Sub

    Private Sub RegistrationMethod(sender As Object, e As EventArgs)
        register()
    End Sub

    Private Sub HomepageMethod(sender As Object, e As EventArgs)
        System.Diagnostics.Process.Start("https://www.homepage.example")
    End Sub

    ''' <summary>
    ''' Chooses the key to check: a 29-character dashed code gets fixed marker text, and any other
    ''' input uses the key box text. The outcome comes from Utilities.ConfirmRegistrationResults.
    ''' </summary>
    Private Sub register()
        Try

            If RegistrationBox.Text.Length = 29 And RegistrationBox.Text.Contains("-") Then
                AppState.RegKey = "relax, you already like a virgin!"
            Else
                AppState.RegKey = RegistrationKeyBox.Text
            End If

            Me.registrationConfirmed = Me.Utilities.ConfirmRegistrationResults(Me.RegistrationBox.Text, AppState.RegKey)

            ' Because Nothing equals "", this branch runs when at least one of the two boxes has
            ' text.
            If RegistrationBox.Text <> Nothing Or RegistrationKeyBox.Text <> Nothing Then

                ' Success needs a confirmed result and neither marker text still in AppState.
                ' While RegKey holds the marker set above, this branch is skipped. VB's And
                ' evaluates all three parts.
                If registrationConfirmed And AppState.RegInfo <> "you have entered an invalid registration key!" And AppState.RegKey <> "relax, you already like a virgin!" Then
                    Me.Hide()
                    ' The form is hidden and a prompt stays open while the state is saved.
                    ' CloseMiniPrompt below removes it.
                    _Main.OpenMiniPrompt("please activate BrasaVik on administrative mode for any of the following: unregister, re-register, upgrade to new trial period, activate programmed scan or convert to licensed software.", Nothing, 0, False)

                    ' The box values replace anything AppState held, including the marker, before
                    ' they are persisted.
                    AppState.RegInfo = RegistrationBox.Text
                    AppState.RegKey = RegistrationKeyBox.Text
                    AppState.RegistrationActive = True

                    VSSettings.StringItem("RegInfo") = AppState.RegInfo
                    VSSettings.StringItem("RegKey") = AppState.RegKey
                    VSSettings.StringItem("") = AppState.RegistrationName
                    VSSettings.StringItem("") = AppState.RegistrationEmail
                    VSSettings.BooleanItem("") = True
                    VSSettings.DateTimeItem("") = AppState.RegistrationDate

                    ' License state is saved first. A sync runs only when SyncLicense is set.
                    AppState.SaveLicenseState()
                    If AppState.SyncLicense Then
                        LicenseSync.Run()
                    End If
                    _Main.CloseMiniPrompt()

                    ' An Expired main window with a saved mode goes back to that mode: SavedMode 2
                    ' gives SetMode(CType(2, VSMode)). An Expired window with SavedMode -1, or any
                    ' other current mode, gets SmartON.
                    If _Main.GetMode() = VSMode.Expired And Not AppState.SavedMode = -1 Then
                        _Main.SetMode(CType(AppState.SavedMode, VSMode))
                    Else
                        _Main.SetMode(VSMode.SmartON)
                    End If
                    _Main.HideProgressBar()

                    ' The snapshot is taken after the new mode is set, and then the form closes.
                    _Main.TakeAdvancedSnapshot()
                    Me.Close()

                    Exit Sub
                Else

                    ' Shows whatever message Utilities holds after the confirmation call, and the
                    ' form stays open for another try.
                    MessageBox.Show(Me.Utilities.Message, "BrasaVik")

                    Exit Sub

                End If

            Else
                ' Only reached when both boxes are empty, so this message always appears here.
                If RegistrationBox.Text = Nothing Or RegistrationKeyBox.Text = Nothing Then
                    MsgBox("please enter both registration and registration key details", MsgBoxStyle.OkOnly)
                End If
            End If

        Catch ex As Exception
            ' Every exception is logged with its message and stack trace separated by CR LF, then
            ' swallowed, so the form stays as it was.
            DeveloperLog.LogError("**register()** " & ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Nothing happens unless the user answers Yes. The placeholder registration values are
    ''' persisted before VSSettings.Reset runs.
    ''' </summary>
    Private Sub regClearMethod(sender As Object, e As EventArgs)
        If MessageBox.Show("your registration data will be deleted and your software will be switched off!", "Brasavik", MessageBoxButtons.YesNo) = System.Windows.Forms.DialogResult.Yes Then

            Me.Hide()
            AppState.RegInfo = "<REGISTRATION_INFO>"
            AppState.RegKey = "<REGISTRATION_KEY>"

            VSSettings.StringItem("RegInfo") = AppState.RegInfo
            VSSettings.StringItem("RegKey") = AppState.RegKey
            _Main.OpenMiniPrompt("please open BrasaVik on administrative mode to unregister.", Nothing, 0, False)

            _Main.BrasaVikService.AutoStartWithWindows(True)

            VSSettings.Reset()
            ResetDragDrop()

            ' The mode is read after Reset, so it is whatever Mode value the reset settings hold.
            _Main.SetMode(CType(VSSettings.IntegerItem("Mode"), VSMode))

            _Main.CloseMiniPrompt()
            Me.Close()

            ' RegistrationActive is cleared only after the form has closed.
            AppState.RegistrationActive = False

        End If
    End Sub

    Private Sub QuarantineGrid_MouseDown(ByVal m As Object, ByVal o As MouseEventArgs)

        'advanced snapshot
        If o.Button = Windows.Forms.MouseButtons.Left Or o.Button = Windows.Forms.MouseButtons.Right Then
            ' The selection is cleared on every left or right click, so a click outside any row
            ' leaves nothing selected.
            Me.FileInfoGridView.ClearSelection()

            ' capture mouse location
            hti = Me.FileInfoGridView.HitTest(o.X, o.Y)

            ' select row by clicked location
            If hti.Type = DataGridViewHitTestType.Cell Then
                Me.FileInfoGridView.Rows(hti.RowIndex).Selected = True

                If o.Button = MouseButtons.Right Then
                    ' Right-clicking a cell opens ContextMenuStrip2 at the pointer, after that
                    ' cell's row has been selected.
                    ContextMenuStrip2.Show(FileInfoGridView, New Point(o.X, o.Y))
                End If

            End If

            ' Row headers get the same selection, but a right-click there opens ContextMenuStrip1
            ' instead.
            If hti.Type = DataGridViewHitTestType.RowHeader Then
                Me.FileInfoGridView.Rows(hti.RowIndex).Selected = True

                If o.Button = MouseButtons.Right Then
                    ContextMenuStrip1.Show(FileInfoGridView, New Point(o.X, o.Y))
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Turns wheel movement into arrow keystrokes sent to the focused control. A positive Delta
    ''' sends Up, and zero or negative sends Down.
    ''' </summary>
    Private Sub mousescroll(ByVal m As Object, ByVal o As MouseEventArgs)

        Try
            If o.Delta > 0 Then
                System.Windows.Forms.SendKeys.Send("{UP}")
            Else

                SendKeys.Send("{DOWN}")

            End If
        Catch ex As Exception
            DeveloperLog.LogError("**mouseScroll()** " & ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Restores rather than deletes. It reads columns 1 to 3 of the row stored in hti and builds
    ''' the quarantine path from column 1: "calc" gives &lt;root&gt;\quarantine\calc.vsq.
    ''' </summary>
    Private Sub deleteInfectedItemMethod(sender As Object, e As EventArgs)
        Try
            Dim processName As String = CStr(FileInfoGridView.Rows(hti.RowIndex).Cells(1).Value)
            Dim newPath As String = CStr(FileInfoGridView.Rows(hti.RowIndex).Cells(2).Value)
            Dim hash As String = CStr(FileInfoGridView.Rows(hti.RowIndex).Cells(3).Value)
            Dim ExistingPath = AppPaths.GetRootFolder() & "\quarantine\" & processName & ".vsq"

            'restore operation
            If System.Windows.Forms.MessageBox.Show("restore " & newPath, "BrasaVik", System.Windows.Forms.MessageBoxButtons.YesNo) = Windows.Forms.DialogResult.Yes Then

                If File.Exists(ExistingPath) Then
                    ' The file moves back to the column 2 path only if the .vsq file exists. A
                    ' failed move jumps to the Catch before storage or the grid change.
                    My.Computer.FileSystem.MoveFile(ExistingPath, newPath)
                End If
                ' The storage entry is removed even when no .vsq file was found.
                _Main.quarantineStorage.RemoveItem(New UserLogItem(DateTime.Now, "", "restored infected file", processName, newPath, hash))
            Else

                ' Answering No leaves the file, the storage and the grid untouched.
                Exit Sub
            End If

            'update grid contents
            FileInfoGridView.Rows.Remove(FileInfoGridView.Rows(hti.RowIndex))

        Catch ex As Exception
            ' Any failure, such as a bad row index or a failed move, is logged and leaves the grid
            ' row in place.
            DeveloperLog.LogError("**deleteInfectedItemMethod()** " & ex.Message & Chr(13) & Chr(10) & ex.StackTrace)
        End Try
    End Sub

#End Region
End Class
