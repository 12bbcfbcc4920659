Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports BrasaVik

''' <summary>
''' The jobs of the settings window, each through its own handler, on the Main form of the fixture (its Load not run)
''' and data put into its storages. Message boxes and dialogs are answered with xdotool.
''' </summary>
<Collection("Service")>
Public Class SettingsTests
    Implements IDisposable

    Private ReadOnly main As Main
    Private ReadOnly form As Settings
    Private ReadOnly sid As String = Settings.CurrentUserSid()

    Public Sub New(fixture As MainFormFixture, service As BrasaVikServiceFixture)
        main = fixture.Form
        ' A service client of its own, apart from the one the earlier tests' handler threads used
        main.BrasaVikService = New VoodooTalk.BrasaVikClient()
        main.snapshotStorage.ClearAll()
        main.UserLogs.ClearUserLog(sid)
        For Each line In main.commandlineStorage.GetAllCommandLines()
            main.commandlineStorage.RemoveItem(line)
        Next
        VSSettings.Reset()
        Globals.SettingsTab = 0
        form = New Settings With {._Main = main}
        ' The whitelist page offers the programs with TCP connections on a timer; that job is tested by itself
        form.ConnectionsTimer.Interval = Integer.MaxValue
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Answering(Sub() form.Dispose())
    End Sub

    ' The window shown on a page, its layout done
    Private Sub ShowPage(page As TabPage)
        form.tabs.SelectedTab = page
        form.Show()
        Application.DoEvents()
    End Sub

    ' A click of the mouse on a row's first cell, as the grid passes it to its handlers
    Private Shared Sub ClickRow(grid As DataGridView, row As Integer, Optional button As MouseButtons = MouseButtons.Left)
        Dim cell = grid.GetCellDisplayRectangle(0, row, False)
        Raise(grid, "OnMouseDown", New MouseEventArgs(button, 1, cell.X + 2, cell.Y + 2, 0))
    End Sub

    Private Shared Sub Raise(control As Object, method As String, e As EventArgs)
        control.GetType().GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {e.GetType()}, Nothing).Invoke(control, {e})
    End Sub

    Private Shared Function Column(grid As DataGridView, index As Integer) As String()
        Return grid.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells(index).Value)).ToArray()
    End Function

    Private Function Snapshot(name As String) As ProcessItem
        Return New ProcessItem(0, name, "/usr/bin/" & name, "hash-" & name, Nothing)
    End Function

    Private Function Paths() As String()
        Return main.snapshotStorage.GetAllProcess().Select(Function(p) p.ProcessPath).ToArray()
    End Function

    ''' <summary>
    ''' Runs the action while the windows that come up are answered: their Yes, OK or Open button is clicked (the display
    ''' has no window manager, so the keyboard focus may lie elsewhere; a click lands where it points), else Return is
    ''' pressed. A dialog of the given title first gets the keys (an xdotool command; {window} stands for the dialog).
    ''' </summary>
    Private Shared Sub Answering(action As Action, Optional title As String = Nothing, Optional keys As String = Nothing)
        Dim chosen = title Is Nothing
        Xdo.Answering(Sub()
                          Dim dialog = If(chosen, "", Xdo.Run("search --onlyvisible --maxdepth 1 --name ""^" & title & "$"""))
                          If dialog <> "" Then
                              Threading.Thread.Sleep(1500)
                              Xdo.Run(keys.Replace("{window}", dialog.Split(ControlChars.Lf).Last()))
                              chosen = True
                              Return
                          End If
                          Dim buttons = Xdo.Run("search --onlyvisible --name ""^(Yes|OK|Open)$""").Split(ControlChars.Lf).
                              Except(Xdo.Run("search --onlyvisible --maxdepth 1 --name """"").Split(ControlChars.Lf)).ToArray()
                          If buttons.Any() Then
                              Xdo.Run("mousemove --window " & buttons.Last() & " 5 5 click 1")
                          Else
                              Xdo.Run("key Return")
                          End If
                      End Sub, action)
        Assert.True(chosen)
    End Sub

    Private Shared Sub ChoosingFile(title As String, path As String, action As Action)
        Answering(action, title, "type --window {window} --delay 20 """ & path & """")
    End Sub

    ' Whitelist page

    <Fact>
    Public Sub TheWhitelistPageListsTheSnapshotAndTheDeleteKeyRemovesTheSelectedEntry()
        main.snapshotStorage.AddProcess(Snapshot("aa"))
        main.snapshotStorage.AddProcess(Snapshot("bb"))
        ShowPage(form.pageSnapshot)
        Assert.Equal({"aa", "bb"}, Column(form.ProcessGrid, 0))

        form.ProcessGrid.CurrentCell = form.ProcessGrid.Rows(1).Cells(0)
        Answering(Sub() Raise(form.ProcessGrid, "OnKeyDown", New KeyEventArgs(Keys.Delete)))

        Assert.Equal({"/usr/bin/aa"}, Paths())
        Assert.Equal({"aa"}, Column(form.ProcessGrid, 0))
    End Sub

    <Fact>
    Public Sub TheMenuRemovesTheClickedEntryFromTheSnapshot()
        main.snapshotStorage.AddProcess(Snapshot("aa"))
        main.snapshotStorage.AddProcess(Snapshot("bb"))
        ShowPage(form.pageSnapshot)

        ClickRow(form.ProcessGrid, 0)
        Answering(Sub() form.RemoveFromSnapshotsToolStripMenuItem.PerformClick())

        Assert.Equal({"/usr/bin/bb"}, Paths())
        Assert.Equal({"bb"}, Column(form.ProcessGrid, 0))
    End Sub

    <Fact>
    Public Sub DeleteAllEmptiesTheSnapshot()
        main.snapshotStorage.AddProcess(Snapshot("aa"))
        main.snapshotStorage.AddProcess(Snapshot("bb"))
        ShowPage(form.pageSnapshot)

        Answering(Sub() form.DeleteAllSnapshotsToolStripMenuItem.PerformClick())

        Assert.Empty(Paths())
        Assert.Equal(0, form.ProcessGrid.Rows.Count)
    End Sub

    ' Logs page

    <Fact>
    Public Sub TheLogsPageListsTheCurrentUsersEntriesOnly()
        main.UserLogs.AddUserLog(New UserLogItem(DateTime.Now.AddMinutes(-1), sid, "", "aa", "/usr/bin/aa", "hash-aa"))
        main.UserLogs.AddUserLog(New UserLogItem(DateTime.Now, sid, "", "bb", "/usr/bin/bb", "hash-bb"))
        main.UserLogs.AddUserLog(New UserLogItem(DateTime.Now, "another user", "", "cc", "/usr/bin/cc", "hash-cc"))

        ShowPage(form.pageLogs)

        Assert.Equal({"bb", "aa"}, Column(form.dgUserLog, 2))
    End Sub

    <Fact>
    Public Sub DenyingAFileHashFromTheLogKeepsItAsADeniedEntry()
        main.UserLogs.AddUserLog(New UserLogItem(DateTime.Now, sid, BrasaVik.My.Strings.Detected, "aa", "/usr/bin/aa", "hash-aa"))
        ShowPage(form.pageLogs)

        ClickRow(form.dgUserLog, 0)
        Answering(Sub() form.DenyFileHashToolStripMenuItem.PerformClick())

        Dim denied = main.UserLogs.GetUserLog(sid).Where(Function(i) i.Action = BrasaVik.My.Strings.Denied).ToList()
        Assert.Equal(2, denied.Count)
        Assert.All(denied, Sub(i) Assert.Equal("hash-aa", i.Hash))
    End Sub

    ' Command-line filters page

    <Fact>
    Public Sub TheCommandLinePageListsTheFiltersAndRemovesTheClickedOne()
        main.commandlineStorage.AddCommandLine("/bin/sh -c one")
        main.commandlineStorage.AddCommandLine("/bin/sh -c two")
        ShowPage(form.pageCommandLines)
        Assert.Equal({"/bin/sh -c one", "/bin/sh -c two"}, Column(form.dgvCommandline, 0))

        ClickRow(form.dgvCommandline, 0)
        Answering(Sub() form.RemoveCommandlineToolStripMenuItem.PerformClick())

        Assert.Equal({"/bin/sh -c two"}, main.commandlineStorage.GetAllCommandLines())
        Assert.Equal({"/bin/sh -c two"}, Column(form.dgvCommandline, 0))

        ' Remove all: every filter, not the clicked one only
        main.commandlineStorage.AddCommandLine("/bin/sh -c three")
        ClickRow(form.dgvCommandline, 0)
        Answering(Sub() form.RemoveAllCommandlinesToolStripMenuItem.PerformClick())
        Assert.Empty(main.commandlineStorage.GetAllCommandLines())
        Assert.Empty(Column(form.dgvCommandline, 0))
    End Sub

    ' Quarantine page: its storage's SQL is hidden (its reads and removals fail), so the rows stand as its list puts them

    Private Function Quarantined(name As String, original As String) As String
        Dim folder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "quarantineStorage")
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, name & ".vir"), "quarantined")
        form.dgvQuarantinedFiles.Rows.Add(DateTime.Now, name, original, "hash-" & name)
        Return Path.Combine(folder, name & ".vir")
    End Function

    <Fact>
    Public Sub RestoringMovesTheFileBackButTheRecordStaysAsItsRemovalFails()
        Dim original = Path.Combine(Path.GetTempPath(), "restored-" & Guid.NewGuid().ToString("N"))
        ShowPage(form.pageQuarantine)
        Dim kept = Quarantined("evil", original)

        ClickRow(form.dgvQuarantinedFiles, 0)
        Answering(Sub() form.RestoreToolStripMenuItem.PerformClick())

        Assert.False(File.Exists(kept))
        Assert.Equal("quarantined", File.ReadAllText(original))
        Assert.Equal(1, form.dgvQuarantinedFiles.Rows.Count)
        File.Delete(original)
    End Sub

    <Fact>
    Public Sub DeletingRemovesTheQuarantinedFile()
        ShowPage(form.pageQuarantine)
        Dim kept = Quarantined("evil", "/tmp/evil")

        ClickRow(form.dgvQuarantinedFiles, 0)
        Answering(Sub() form.DeleteToolStripMenuItem.PerformClick())

        Assert.False(File.Exists(kept))
        Assert.False(File.Exists("/tmp/evil"))
    End Sub

    <Fact>
    Public Sub ClearingAllEmptiesTheQuarantineFolderAndTheList()
        ShowPage(form.pageQuarantine)
        Dim first = Quarantined("one", "/tmp/one")
        Dim second = Quarantined("two", "/tmp/two")

        Answering(Sub() form.ClearQuarantineToolStripMenuItem.PerformClick())

        Assert.False(File.Exists(first))
        Assert.False(File.Exists(second))
        Assert.Equal(0, form.dgvQuarantinedFiles.Rows.Count)
    End Sub

    ' Registration page

    <Fact>
    Public Sub ASerialTypedInTheRegistrationBoxShowsItIsBeingChecked()
        ShowPage(form.pageRegistration)

        form.RegistrationBox.Text = "AAAAA-BBBBB-CCCCC-DDDDD-EEEEE"

        Assert.Equal("please wait", form.RegistrationStatusLabel.Text)
        Assert.False(form.RegistrationKeyBox.Enabled)
        Assert.Equal("AAAAA-BBBBB-CCCCC-DDDDD-EEEEE", AppState.RegInfo)
    End Sub

    ''' <summary>
    ''' The program's settings point the internet check and the licence server at the licence stand-in, which always
    ''' refuses: Utilities.Register answers Failed, the key is not kept and the mode stays Expired.
    ''' </summary>
    <Fact>
    Public Sub TheLicenceServerRefusesTheRegistrationAndTheModeStaysExpired()
        Dim script = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/licence/licence.py"))
        Dim port = New Uri(MainGlobals.REGISTRATION_SCRIPT_LOCATION).Port
        Using server = Process.Start(New ProcessStartInfo("python3", """" & script & """ " & port) With {.UseShellExecute = False})
            Try
                For tries = 1 To 40
                    If Utilities.CheckForInternetConnection() Then Exit For
                    Threading.Thread.Sleep(250)
                Next
                main.SetMode(VSMode.Expired)
                ShowPage(form.pageRegistration)
                form.RegistrationBox.Text = "someone@example.org"
                form.RegistrationKeyBox.Text = "not a key"

                Answering(Sub() form.RegisterButton.PerformClick())

                Assert.False(form.registrationConfirmed)
                Assert.Null(VSSettings.StringItem("RegKey"))
                Assert.Equal(VSMode.Expired, main.GetMode())
            Finally
                server.Kill()
                server.WaitForExit()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ASerialInTheEmailBoxIsRefused()
        main.SetMode(VSMode.Expired)
        ShowPage(form.pageRegistration)
        form.RegistrationBox.Text = "AAAAA-BBBBB-CCCCC-DDDDD-EEEEE"

        Answering(Sub() form.RegisterButton.PerformClick())

        Assert.Null(VSSettings.StringItem("RegKey"))
        Assert.Equal(VSMode.Expired, main.GetMode())
        Assert.True(form.Visible)
    End Sub

    <Fact>
    Public Sub UnregisteringClearsTheSettingsAndSetsTheStoredMode()
        VSSettings.StringItem("RegKey") = "key"
        main.SetMode(VSMode.SmartON)
        ShowPage(form.pageRegistration)

        Answering(Sub() form.UnregisterButton.PerformClick())

        Assert.Null(VSSettings.StringItem("RegKey"))
        Assert.Equal(CType(0, VSMode), main.GetMode())
        Assert.False(form.Visible)
    End Sub

    ' Options page

    <Fact>
    Public Sub AFullResetClearsTheUsersLogTheSnapshotAndTheSettings()
        main.UserLogs.AddUserLog(New UserLogItem(DateTime.Now, sid, "", "aa", "/usr/bin/aa", "hash-aa"))
        main.snapshotStorage.AddProcess(Snapshot("aa"))
        VSSettings.StringItem("RegKey") = "key"
        Variables.ActiveAdvSnapshot = False
        Try
            ShowPage(form.pageOptions)

            Answering(Sub() form.btnFullReset.PerformClick())

            Assert.Empty(main.UserLogs.GetUserLog(sid))
            Assert.DoesNotContain("/usr/bin/aa", Paths())
            ' The service's new snapshot is the whitelist again
            Assert.Contains("/usr/bin/env", Column(form.ProcessGrid, 1))
            Assert.Null(VSSettings.StringItem("RegKey"))
            Assert.Equal(0, form.dgUserLog.Rows.Count)
        Finally
            Variables.ActiveAdvSnapshot = True
        End Try
    End Sub

    <Fact>
    Public Sub TheSettingsAndTheProtectedFilesAreBackedUpBesideTheProgram()
        ' Each backup under the name its restore dialog asks for
        Dim settingsBackup = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VSSettings.xml")
        Dim filesBackup = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VSProtectedFiles.db")
        File.Delete(settingsBackup)
        File.Delete(filesBackup)
        VSSettings.StringItem("RegKey") = "key"
        main.snapshotStorage.AddProcess(Snapshot("aa"))
        ShowPage(form.pageOptions)

        Answering(Sub() form.btnBackupSettings.PerformClick())
        Assert.Equal(File.ReadAllBytes(VSSettings.FilePath), File.ReadAllBytes(settingsBackup))

        Answering(Sub() form.btnBackupVSProtectedFiles.PerformClick())
        Assert.Equal(File.ReadAllBytes(Main.Path.lc), File.ReadAllBytes(filesBackup))
        Assert.Equal(File.ReadAllBytes(VSSettings.FilePath), File.ReadAllBytes(settingsBackup))
    End Sub

    <Fact>
    Public Sub RestoringTheProtectedFilesTakesTheChosenFileAsTheSnapshot()
        Dim chosen = Path.Combine(Path.GetTempPath(), "protected-files-" & Guid.NewGuid().ToString("N"))
        Storage.InitializeSnapShotFileSchema(chosen)
        Call New SnapShotStorage(chosen).AddProcess(Snapshot("restored"))
        main.snapshotStorage.AddProcess(Snapshot("aa"))
        ShowPage(form.pageOptions)

        ChoosingFile("Open", chosen, Sub() form.btnRestoreVSProtectedFiles.PerformClick())

        Assert.Equal({"/usr/bin/restored"}, Paths())
        File.Delete(chosen)
    End Sub

    <Fact>
    Public Sub SavedOptionsAreStoredAndReadBackWhenTheWindowOpens()
        ShowPage(form.pageOptions)
        form.EnableProcessControl.Checked = True
        form.ScanTime.Value = 7
        form.AdministrationLockDownPassword.Text = "secret"
        SharedLogic.GroupWindowsProperlyKeys = "properly"
        SharedLogic.GroupWindowsPolicies = "policies"

        Answering(Sub() form.btnSave.PerformClick())

        Assert.Equal("True", VSSettings.StringItem("EnableProcessControl"))
        Assert.Equal({"properly", "policies"}, {VSSettings.StringItem("gwplKey"), VSSettings.StringItem("gwpl")})
        Using reopened As New Settings With {._Main = main}
            reopened.Show()
            Assert.True(reopened.EnableProcessControl.Checked)
            Assert.Equal(7, reopened.ScanTime.Value)
            Assert.Equal("secret", reopened.AdministrationLockDownPassword.Text)
            Answering(Sub() reopened.Close())
        End Using
    End Sub

    <Fact>
    Public Sub TheWatchListAndExclusionsAreSavedAndDefaultsClearThem()
        ShowPage(form.pageOptions)
        form.WatchFoldersTextBox.Text = "/home"
        form.ExcludeFilesTextBox.Text = "/home"
        form.ExcludeProcessesTextBox.Text = "sh"

        form.btnSaveExclusions.PerformClick()
        Assert.Equal("/home", VSSettings.StringItem("Exclusions"))
        Assert.Equal("sh", VSSettings.StringItem("Watcherlist"))

        form.btnDefaultExclusions.PerformClick()
        Assert.Equal("", VSSettings.StringItem("Exclusions"))
        Assert.Equal("", form.WatchFoldersTextBox.Text)
    End Sub

    ' Appearance page

    <Fact>
    Public Sub TheColourPickerColoursTheButtonsWithTheChosenColour()
        Globals.ForeColor = Color.Blue.ToArgb().ToString()
        ShowPage(form.pageAppearance)

        Answering(Sub() Raise(form.btnChangeColour, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, 2, 2, 0)))

        Assert.Equal(Color.Blue.ToArgb().ToString(), Globals.ForeColor)
        Assert.Equal(Color.Blue.ToArgb(), form.btnChangeColour2.ForeColor.ToArgb())

        ' A right click arms the undo; a pick of the back colour keeps its own previous colour; a left click undoes the
        ' fore colour, the back colour's undo restores its own, and the next click opens the dialog again
        Dim click = Sub(button As Button, mouse As MouseButtons) Answering(Sub() Raise(button, "OnMouseUp", New MouseEventArgs(mouse, 1, 2, 2, 0)))
        Globals.NormalColor = Color.Green.ToArgb().ToString()
        click(form.btnChangeColour, MouseButtons.Right)
        click(form.btnChangeColour2, MouseButtons.Left)
        click(form.btnChangeColour, MouseButtons.Left)
        Assert.Equal(Color.Blue.ToArgb().ToString(), Globals.ForeColor)
        click(form.btnChangeColour2, MouseButtons.Right)
        click(form.btnChangeColour2, MouseButtons.Left)
        Assert.Equal(Color.Green.ToArgb(), form.btnChangeColour.FlatAppearance.MouseOverBackColor.ToArgb())
        Globals.ForeColor = Color.Red.ToArgb().ToString()
        click(form.btnChangeColour, MouseButtons.Left)
        Assert.Equal(Color.Red.ToArgb(), form.btnChangeColour2.ForeColor.ToArgb())
    End Sub

    <Fact>
    Public Sub TheMiniPromptOpacitySliderSetsTheMiniPromptsOpacity()
        main.OpenMiniPrompt("Notice from a test", Nothing, 0, False)
        ShowPage(form.pageAppearance)
        form.sldMiniPromptOpacity.Value = 40
        Raise(form.sldMiniPromptOpacity, "OnScroll", EventArgs.Empty)
        Assert.Equal(0.4, main.MiniPromptForm.Opacity, 2)
        Assert.Equal(1.0, main.Opacity, 2)
        main.CloseMiniPrompt()
    End Sub

    <Fact>
    Public Sub ResettingTheLayoutRestoresTheDefaultColours()
        Globals.BackColor = Color.Red.ToArgb().ToString()
        ShowPage(form.pageAppearance)

        Answering(Sub() form.btnResetLayout.PerformClick())

        Assert.Equal("-15395015", Globals.BackColor)
        Assert.Equal(-15395015, form.BackColor.ToArgb())
    End Sub

    ' TCP connections and the network programs of the whitelist

    <Fact>
    Public Sub AProgramWithATcpConnectionIsOfferedAndWhitelistedIntoAFreeBox()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Try
            ShowPage(form.pageSnapshot)
            Dim tick = GetType(Settings).GetMethod("TimerTick", BindingFlags.Instance Or BindingFlags.NonPublic)

            Answering(Sub() tick.Invoke(form, {form.ConnectionsTimer, EventArgs.Empty}))

            Dim boxes = {form.pth_WL_SCR_D, form.pth_WL_SYS_D, form.pth_WL_NET_D, form.pth_WL_SP_D, form.pth_WL_APT_D, form.pth_WL_WEB_CL_D,
                         form.pth_WL_WEB_S_D, form.pth_WL_WEB_P_D}.Select(Function(b) b.Text)
            Assert.Contains(Process.GetCurrentProcess().ProcessName.ToLower(), boxes)
        Finally
            listener.Stop()
        End Try
    End Sub

    ' Pickers

    <Fact>
    Public Sub TheFilePickerPutsTheChosenProgramsNameInItsBox()
        ShowPage(form.pageOptions)

        ChoosingFile("Select Process To Scan", "/bin/true", Sub() Raise(form.ExcludeProcessPathTextBox, "OnMouseDoubleClick", New MouseEventArgs(MouseButtons.Left, 2, 2, 2, 0)))

        Assert.Equal("true", form.ExcludeProcessPathTextBox.Text)
    End Sub

    <Fact>
    Public Sub TheFolderPickerShowsTheChosenFolder()
        ShowPage(form.pageAppearance)

        ' The tree's second node is the root folder
        Answering(Sub() form.btnBrasaVikDirectory.PerformClick(), "Browse For Folder", "key --window {window} Tab Down Down Return")

        Assert.Equal("/", form.lblBrasaVikDirectory.Text)
    End Sub
End Class
