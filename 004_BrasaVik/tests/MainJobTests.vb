Imports System.Reflection
Imports System.Windows.Forms
Imports BrasaVik

''' <summary>
''' Runs an action while a timer on this thread answers each window that comes up (a modal window pumps this thread's
''' messages): it clicks the button with the given text, or closes the window. Gives the windows it met.
''' </summary>
Friend NotInheritable Class Dialogs
    Public Shared Function Answering(button As String, action As Action, Optional password As String = Nothing) As List(Of Form)
        Dim known = Application.OpenForms.Cast(Of Form)().ToList()
        Dim seen As New List(Of Form)
        Using timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       For Each window In Application.OpenForms.Cast(Of Form)().ToList()
                                           If known.Contains(window) Then Continue For
                                           If Not seen.Contains(window) Then seen.Add(window)
                                           Dim target = FindButton(window, button)
                                           If password IsNot Nothing AndAlso TypeOf window Is Password Then window.Controls.OfType(Of TextBox)().Single().Text = password
                                           If target IsNot Nothing Then
                                               target.PerformClick()
                                           Else
                                               window.DialogResult = DialogResult.Cancel
                                               window.Close()
                                           End If
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return seen
    End Function

    Private Shared Function FindButton(parent As Control, text As String) As Button
        For Each child As Control In parent.Controls
            If TypeOf child Is Button AndAlso child.Text.Replace("&", "") = text Then Return child
            Dim inner = FindButton(child, text)
            If inner IsNot Nothing Then Return inner
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Lets this thread's timers and posted calls run for a while.
    ''' </summary>
    Public Shared Sub Pump(milliseconds As Integer, Optional until As Func(Of Boolean) = Nothing)
        Dim watch = Stopwatch.StartNew()
        While watch.ElapsedMilliseconds < milliseconds AndAlso (until Is Nothing OrElse Not until())
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
    End Sub
End Class

''' <summary>
''' The Main form's jobs from their own handlers, on the Main form made through My.Forms with its Load not run.
''' </summary>
<Collection("Service")>
Public Class MainJobTests

    Private ReadOnly form As Main
    Private Shared timersWired As Boolean

    Public Sub New(fixture As MainFormFixture, service As BrasaVikServiceFixture)
        form = fixture.Form
        Dim handle = form.Handle   ' the shown form has its window: calls from other threads are posted to it
    End Sub

    Private Shared Function Run(target As Object, name As String, ParamArray args As Object()) As Object
        Dim flags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.NonPublic Or BindingFlags.Public
        Dim type = If(TypeOf target Is Type, CType(target, Type), target.GetType())
        Return type.GetMethod(name, flags).Invoke(If(TypeOf target Is Type, Nothing, target), args)
    End Function

    Private Shared Function Field(Of T)(target As Object, name As String) As T
        Return target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(target)
    End Function

    ''' <summary>
    ''' A copy of a harmless program under the given process name, running.
    ''' </summary>
    Private Shared Function StartNamed(name As String) As Process
        Dim folder = Path.Combine(Path.GetTempPath(), "brasavik-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim program = Path.Combine(folder, name)
        IO.File.Copy("/bin/sleep", program)
        Process.Start("chmod", "+x """ & program & """").WaitForExit()
        Dim started = Process.Start(New ProcessStartInfo(program, "60") With {.UseShellExecute = False})
        Dialogs.Pump(5000, Function() Process.GetProcessesByName(name).Any(Function(p) p.Id = started.Id))
        Return started
    End Function

    <Fact>
    Public Sub TrayMenuOpeningShowsTheItemsOfTheMenuState()
        form.SetMode(VSMode.SmartON)
        Dim menu = form.TrayIcon.ContextMenuStrip
        menu.Show()
        Assert.True(PopupIsOpen)
        menu.Close()
        Assert.False(PopupIsOpen)
        Assert.True(form.msSwitchOn.Available And form.msSwitchAutoActivate.Available And form.msOptions.Available And form.msVSStatus.Available)
        Assert.False(form.msSwitchOff.Available Or form.msSwitchTraining.Available Or form.msSwitchRunSmart.Available Or form.msSwitchDisableProtection.Available)

        ' The mode switches hidden, and the separator shown while protection is disabled
        form.eh = True
        form.eo = True
        form.SetMode(VSMode.DisableProtection)
        Try
            menu.Show()
            menu.Close()
            Assert.False(form.msSwitchOn.Available Or form.msSwitchAutoActivate.Available Or form.msSwitchDisableProtection.Available)
            Assert.True(form.bgShow1.Available)
        Finally
            form.eh = False
            form.eo = False
        End Try
    End Sub

    <Fact>
    Public Sub TrayModeItemsSetTheModeAndTickTheirItem()
        Dim items = {form.DisableToolStripMenuItem, form.TrainingModeOnToolStripMenuItem, form.IgnorePossibleMaliciousProcessesToolStripMenuItem, form.AutomaticDetectionToolStripMenuItem, form.AlwaysOnToolStripMenuItem}
        Dim modes = {VSMode.DisableProtection, VSMode.Training, VSMode.ScanAllow, VSMode.SmartON, VSMode.AlwaysON}
        For i = 0 To items.Length - 1
            items(i).PerformClick()
            Assert.Equal(modes(i), form.GetMode())
            For j = 0 To items.Length - 1
                Assert.Equal(i = j, items(j).Checked)
            Next
        Next
        ' An expired licence is not left from the tray menu
        form.SetMode(VSMode.Expired)
        form.AlwaysOnToolStripMenuItem.PerformClick()
        Assert.Equal(VSMode.Expired, form.GetMode())

        form.AutoReactivateToolStripMenuItem.PerformClick()
        Try
            Assert.True(auto_enable_vs)
            Assert.True(form.AutoReactivateToolStripMenuItem.Checked)
        Finally
            form.AutoReactivateToolStripMenuItem.PerformClick()
        End Try
        Assert.False(form.AutoReactivateToolStripMenuItem.Checked)
    End Sub

    <Fact>
    Public Sub ModePictureClickTogglesAlwaysAndSmartButNotExpired()
        For Each change In {({VSMode.Expired, VSMode.Expired}), ({VSMode.SmartON, VSMode.SmartOFF}), ({VSMode.AlwaysOFF, VSMode.AlwaysON}), ({VSMode.AlwaysON, VSMode.AlwaysOFF})}
            form.SetMode(change(0))
            Run(form.Mode_PictureBox, "OnClick", EventArgs.Empty)
            Assert.Equal(change(1), form.GetMode())
        Next
    End Sub

    <Fact>
    Public Sub HowItWorksOpensAndItsButtonsTurnThePages()
        GlobalVariables.ShowSlideShowOnTheStartUp = True
        VSSettings.BooleanItem("ShowSlideShowOnTheStartUp") = True
        form.HowItWorksToolStripMenuItem.PerformClick()
        Dim window = Application.OpenForms.OfType(Of HowItWorks)().Single()
        Try
            Assert.Same(form, window._Main)
            Assert.True(window.btn_Exit.Visible)
            Assert.False(window.btn_How.Visible)
            Assert.False(VSSettings.BooleanItem("ShowSlideShowOnTheStartUp"))

            window.btn_Exit.PerformClick()  ' leaves the slide show: buttons stay
            Assert.True(window.btn_Exit.Visible)
            window.btn_Exit.PerformClick()
            Assert.False(window.btn_Exit.Visible)
            Assert.True(window.btn_How.Visible)
            window.btn_How.PerformClick()
            Assert.True(window.btn_Exit.Visible)
            Assert.False(window.btn_How.Visible)
        Finally
            window.Close()
        End Try
    End Sub

    <Fact>
    Public Sub OptionsOpenTheSettingsOrFirstThePassword()
        Dim seen = Dialogs.Answering("", Sub() form.msOptions.PerformClick())
        Assert.Single(seen.OfType(Of Settings)())
        Assert.False(PopupIsOpen)

        SharedLogic.AdministrationLockSettingsPassword = "secret"
        Try
            ' The lock password is kept lowercased; a wrong one keeps the settings shut, the right one opens them, visible
            seen = Dialogs.Answering("OK", Sub() form.msOptions.PerformClick(), "Wrong")
            Assert.Single(seen.OfType(Of Password)())
            Assert.Empty(seen.OfType(Of Settings)())
            seen = Dialogs.Answering("OK", Sub() form.msOptions.PerformClick(), "Secret")
            Assert.Single(seen.OfType(Of Password)())
            Assert.Equal(1.0, seen.OfType(Of Settings)().Single().Opacity)
        Finally
            SharedLogic.AdministrationLockSettingsPassword = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub UpdateCheckOfflineTellsTheUserOnlyWhenUpdateNotesAreOn()
        Assert.Empty(Dialogs.Answering("OK", Sub() form.CheckForUpdateToolStripMenuItem.PerformClick()))
        form.ignoreUpdateNotify = False
        Try
            Assert.Single(Dialogs.Answering("OK", Sub() form.CheckForUpdateToolStripMenuItem.PerformClick()))
        Finally
            form.ignoreUpdateNotify = True
        End Try
    End Sub

    <Fact>
    Public Sub ShieldGoesToTheCornerOrToItsStoredPlaceWhenOnScreen()
        Dim area = Screen.GetWorkingArea(New Drawing.Point(0, 0))
        form.bgShow2.Checked = True
        form.bgShow2.PerformClick()
        Assert.Equal(New Drawing.Point(area.Width - form.Width - 18, area.Height - form.Height), form.Location)
        Assert.False(form.bgShow2.Checked)

        form.shieldTop = 5
        form.shieldLeft = 7
        form.ManualPostionShield()
        Assert.Equal(New Drawing.Point(7, 5), form.Location)
        form.shieldTop = -1
        form.ManualPostionShield()
        Assert.Equal(New Drawing.Point(area.Width - form.Width, area.Height - form.Height), form.Location)
    End Sub

    <Fact>
    Public Sub BlinkTimerFlashesTheShieldUntilStopped()
        If Not timersWired Then form.InitTimer()
        timersWired = True
        form.SetMode(VSMode.SmartOFF)
        Dim modeColor = form.StatusPanel.BackColor
        Dim colors As New HashSet(Of Drawing.Color)
        Run(form, "StartBlinkTimer")
        Try
            Assert.True(form.BrasaVikIsFlashing)
            Dialogs.Pump(1500, Function() Not colors.Add(form.StatusPanel.BackColor) AndAlso colors.Count > 1)
            Assert.True(colors.Count > 1)
        Finally
            form.StopBlinkTimer()
        End Try
        Assert.False(form.BrasaVikIsFlashing)
        Assert.False(form.BlinkTimer.Enabled)
        Assert.Equal(modeColor, form.StatusPanel.BackColor)
    End Sub

    <Fact>
    Public Sub TrainingOnIdleStartsAfterTheIdleTimeAndEndsOnInput()
        form.SetMode(VSMode.AlwaysON)
        form.idleSecondsBeforeTraining = -1   ' any idle time is over the limit
        Run(form, "AutoActivateTimer_Tick", Nothing, EventArgs.Empty)
        Assert.Equal(VSMode.AlwaysON, form.GetMode())   ' the option is off

        form.trainingOnIdleEnabled = True
        Try
            Run(form, "AutoActivateTimer_Tick", Nothing, EventArgs.Empty)
            Assert.Equal(VSMode.Training, form.GetMode())
            form.idleSecondsBeforeTraining = 1000   ' the user is back (the stand-in reports input just now)
            Run(form, "AutoActivateTimer_Tick", Nothing, EventArgs.Empty)
            Assert.Equal(VSMode.AlwaysON, form.GetMode())
        Finally
            form.trainingOnIdleEnabled = False
            form.idleSecondsBeforeTraining = 0
        End Try
    End Sub

    <Fact>
    Public Sub AutoReactivateRestoresProtectionWhenItsTimeIsUp()
        auto_enable_vs = True
        Try
            form.SetMode(VSMode.AlwaysOFF)
            Assert.True(form.reactivateTimer.Enabled)
            Assert.Equal(60000.0, form.reactivateTimer.Interval)
            Run(form, "ReactivateShield", Nothing, Nothing)
            Assert.Equal(VSMode.AlwaysON, form.GetMode())
            Assert.False(form.reactivateTimer.Enabled)

            ' Smart mode comes back only while a browser runs
            form.SetMode(VSMode.SmartOFF)
            Run(form, "ReactivateShield", Nothing, Nothing)
            Assert.Equal(VSMode.SmartOFF, form.GetMode())
        Finally
            auto_enable_vs = False
            form.reactivateTimer.Enabled = False
        End Try
    End Sub

    <Fact>
    Public Sub ProtectionOffReminderAsksAndTurnsProtectionBackOn()
        Dim reminder = Field(Of Timers.Timer)(form, "notifyOffTimer")
        form.notifyOffEnabled = True
        form.notifyOffMinutes = 1
        Try
            form.SetMode(VSMode.DisableProtection)
            Assert.True(reminder.Enabled)
            Assert.Equal(60000.0, reminder.Interval)
            Assert.Single(Dialogs.Answering("No", Sub() Run(form, "NotifyOffTimer_Elapsed", Nothing, Nothing)))
            Assert.Equal(VSMode.DisableProtection, form.GetMode())
            Assert.True(reminder.Enabled)
            Assert.Single(Dialogs.Answering("Yes", Sub() Run(form, "NotifyOffTimer_Elapsed", Nothing, Nothing)))
            Assert.Equal(VSMode.SmartON, form.GetMode())
            Assert.False(reminder.Enabled)
        Finally
            form.notifyOffEnabled = False
            form.notifyOffMinutes = 0
            reminder.Enabled = False
        End Try
    End Sub

    <Fact>
    Public Sub MonitorThreadTurnsSmartProtectionOnWhileABrowserRuns()
        form.SetMode(VSMode.SmartON)
        Dim monitor As New Threading.Thread(AddressOf form.MonitorProcess) With {.IsBackground = True}
        monitor.Start()
        Try
            Dialogs.Pump(5000, Function() form.GetMode() = VSMode.SmartOFF)
            Assert.Equal(VSMode.SmartOFF, form.GetMode())
            Using browser = StartNamed(BROWSER_CHROMIUM)
                Dialogs.Pump(5000, Function() form.GetMode() = VSMode.SmartON)
                Assert.Equal(VSMode.SmartON, form.GetMode())
                browser.Kill()
                browser.WaitForExit()
            End Using
            Dialogs.Pump(5000, Function() form.GetMode() = VSMode.SmartOFF)
            Assert.Equal(VSMode.SmartOFF, form.GetMode())
            Assert.True(monitor.IsAlive)   ' the stand-in's user32 answers: no conflicting window, no foreground window
        Finally
            monitor.Abort()
            monitor.Join()
        End Try
    End Sub

    <Fact>
    Public Sub MainOnTopShowsTheShieldOrHidesItEveryFourthRound()
        PopupIsOpen = False
        HideInFullScreen = True
        MainWindowMode = "hidden"
        form.TopMost = False
        Try
            For round = 1 To 4
                form.MainOnTop()
            Next
            Assert.False(form.TopMost)

            MainWindowMode = ""
            For round = 1 To 4
                form.MainOnTop()
            Next
            Assert.True(form.TopMost)   ' the stand-in has no full-screen window
        Finally
            HideInFullScreen = False
            MainWindowMode = ""
        End Try
    End Sub

    <Fact>
    Public Sub SnapshotSyncGetsAnEmptyMasterListAndKeepsTheSnapshot()
        Dim item As New ProcessItem(0, "kept.exe", "/kept/kept.exe", New String("a"c, 64), Nothing)
        form.snapshotStorage.AddProcess(item)
        LocalSettings.subscriberID = "subscriber"
        LocalSettings.subscriberKey = "key"
        LocalSettings.method_syncmasterlist = True
        Try
            Assert.Empty(HttpHelper.GetMasterProcessList())
            form.BackgroundWorkerSyncSnapshotHandler()
            Dialogs.Pump(10000, Function() Not form.BackgroundWorkerSyncSnapshot.IsBusy)
            Assert.False(form.BackgroundWorkerSyncSnapshot.IsBusy)
            Assert.Contains(form.snapshotStorage.GetAllProcess(), Function(p) p.ProcessPath = item.ProcessPath)
        Finally
            LocalSettings.subscriberID = ""
            LocalSettings.subscriberKey = ""
            LocalSettings.method_syncmasterlist = False
            form.snapshotStorage.RemoveProcess(item)
        End Try
    End Sub

    <Fact>
    Public Sub AdvancedSnapshotAddsTheRegisteredProgramsWhenTheUserAgrees()
        Dim folder = Path.Combine(Path.GetTempPath(), "brasavik-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim program = Path.Combine(folder, "registered.exe")
        IO.File.WriteAllText(program, "a registered program")
        Dim uninstaller = Path.Combine(folder, "uninstall.exe")
        IO.File.WriteAllText(uninstaller, "its uninstaller")
        Dim uninstall = "SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall"
        Using key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(uninstall & "\RegisteredTest")
            key.SetValue("", program)
            key.SetValue("UninstallString", uninstaller)
        End Using
        Try
            Assert.Single(Dialogs.Answering("No", Sub() form.TakeAdvancedSnapshot()))
            Assert.DoesNotContain(form.snapshotStorage.GetAllProcess(), Function(p) p.ProcessPath = program)

            Assert.Single(Dialogs.Answering("Yes", Sub() form.TakeAdvancedSnapshot()))
            Assert.Contains(form.snapshotStorage.GetAllProcess(), Function(p) p.ProcessPath = program)
            Assert.Contains(form.snapshotStorage.GetAllProcess(), Function(p) p.ProcessPath = uninstaller)
        Finally
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(uninstall & "\RegisteredTest")
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub TrackersListTheRunningProcessesAndTheRundll32Ones()
        form.InitializePIDTracker()
        Assert.Contains(CStr(Process.GetCurrentProcess().Id), form.startupProcessIds)
        Using rundll = StartNamed("vd")   ' the tracked name is hidden: its holder's identifier serves
            form.InitializeRundll32Tracker()
            Assert.Equal({CStr(rundll.Id)}, form.rundll32ProcessIds)
            rundll.Kill()
        End Using
    End Sub

    <Fact>
    Public Sub StartMenuWatchStartsAndLeavesWhatTheHiddenNamesCover()
        Run(GetType(Main), "WatchStartMenuFolders")
        Dim file = Path.GetTempFileName()
        Try
            Assert.Empty(Dialogs.Answering("No", Sub() Run(GetType(Main), "StartMenuItemCreated", Nothing, New FileSystemEventArgs(WatcherChangeTypes.Created, Path.GetDirectoryName(file), Path.GetFileName(file)))))
            Assert.True(IO.File.Exists(file))
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub SessionEndClosesTheFormAndTheClosingSavesTheSettings()
        ' A Main form of its own (My.Forms gives each thread one), so that the shared one stays open
        Dim closed As Main = Nothing
        Dim errors As New List(Of Exception)
        Last_Cert_Store_Update = New Date(2020, 2, 2)
        Dim worker As New Threading.Thread(Sub()
                                               closed = BrasaVik.My.MyProject.Forms.Main
                                               Dim handle = closed.Handle
                                               AddHandler Application.ThreadException, Sub(s, e) errors.Add(e.Exception)
                                               Try
                                                   Run(closed, "Main_SessionEnding", Nothing, New Microsoft.Win32.SessionEndingEventArgs(Microsoft.Win32.SessionEndReasons.Logoff))
                                               Catch ex As Exception
                                                   errors.Add(ex)
                                               End Try
                                           End Sub)
        worker.SetApartmentState(Threading.ApartmentState.STA)
        worker.Start()
        worker.Join()
        MainModule.Default.RunningMain = form
        Assert.True(power_proc_flag)
        Assert.True(closed.IsDisposed)
        Assert.False(closed.TrayIcon.Visible)
        ' The settings' names are hidden: each is stored under the same key, the last one stays
        Assert.Equal(New Date(2020, 2, 2), VSSettings.DateTimeItem(""))
    End Sub
End Class
