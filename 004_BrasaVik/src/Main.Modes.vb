' Keeps the form's protection mode and its on-screen state in step. SetMode records the previous
' mode, stores the new one in Configs, runs the auto-reactivate and notify-off handlers, and then
' refreshes the picture box, tray icon and panel colour through UpdateUIForModeChange, which
' passes the menu check marks to UpdateMenuItem on the UI thread. Autoactivate and
' CheckForConflictingWindow move between the ON and OFF forms of the Smart and Always modes,
' always through SetMode. MainOnTop is called repeatedly and acts on every fourth call, while the
' progress-bar pair remembers whether the ZeroPoint panel was visible so that hiding the progress
' panel can restore it. Two shared FileSystemWatchers prompt about new Start Menu entries and
' delete the ones the user rejects.
Imports System.IO
Imports System.Security.Permissions

Partial Public Class Main
    Inherits Form

    ''' <summary>
    ''' Queried by MainOnTop when HideInFullScreen is set; while a full-screen application runs, the
    ''' window is made fully transparent instead of being raised.
    ''' </summary>
    Private FullScreenChecker As FullScreenDetector
    ''' <summary>
    ''' Written by SwitchONTabLocked just before it hides ZeroPoint_Panel and read by
    ''' SwitchOFFTabLocked, so it only holds a meaningful value after ShowProgressBar has run.
    ''' </summary>
    Private ZeroPointWasVisible As Boolean
    ''' <summary>
    ''' Counts MainOnTop calls that get past its early exit; it is reset to 0 on reaching 4, so it
    ''' cycles through 1, 2, 3 and 4.
    ''' </summary>
    Private OnTopCounter As Integer
    ''' <summary>
    ''' While True, MainOnTop returns before counting, which freezes the cycle where it stands.
    ''' </summary>
    Private OnTopSuspended As Boolean
    ''' <summary>
    ''' Latch that limits the conflict prompt to one showing per appearance of the window; it is
    ''' cleared once FindWindow no longer finds that window.
    ''' </summary>
    Private ConflictWarningShown As Boolean

    'Watchers stay referenced so that they keep raising events
    Private Shared StartMenuFolderWatcher As FileSystemWatcher
    ''' <summary>
    ''' Both watchers share the StartMenuItemCreated handler.
    ''' </summary>
    Private Shared SecondFolderWatcher As FileSystemWatcher

    'Warn once when a conflicting program window is found and lower the protection level if the user agrees
    Private Sub CheckForConflictingWindow(ByVal currentMode As VSMode)
        ' Each branch looks up a top-level window by title and then runs the same prompt and latch
        ' steps; the WindowsVersion comparisons only choose which branch runs.
        If WindowsVersion < "" Then
            ' FindWindow returns zero when no window matches, so a nonzero handle together with a
            ' clear latch is what leads to the prompt.
            Dim windowHandle As Integer = CInt(NativeMethods.FindWindow(Nothing, ""))
            If Not windowHandle.ToString() = 0 And Not ConflictWarningShown Then
                ConflictWarningShown = True
                ' The latch is set before this check, so in any mode other than the two ON modes
                ' no prompt appears until the window goes away and comes back.
                If currentMode = VSMode.SmartON Or currentMode = VSMode.AlwaysON Then
                    Me.TopMost = True
                    If MessageBox.Show("", "", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                        ' On Yes, ConflictModeEnabled is set and the mode drops to its OFF twin
                        ' (SmartON to SmartOFF, AlwaysON to AlwaysOFF) through SetMode, which also
                        ' stores the change and refreshes the UI.
                        ConflictModeEnabled = True
                        If currentMode = VSMode.SmartON Then
                            SetMode(VSMode.SmartOFF)
                        ElseIf currentMode = VSMode.AlwaysON Then
                            SetMode(VSMode.AlwaysOFF)
                        End If
                    End If
                End If
            End If
            ' Clears the latch once the window is gone, so a later reappearance prompts again.
            If windowHandle.ToString() = 0 Then
                ConflictWarningShown = False
            End If
        ElseIf WindowsVersion < "" Then
            Dim windowHandle As Integer = CInt(NativeMethods.FindWindow(Nothing, ""))
            If Not windowHandle.ToString() = 0 And Not ConflictWarningShown Then
                ConflictWarningShown = True
                If currentMode = VSMode.SmartON Or currentMode = VSMode.AlwaysON Then
                    Me.TopMost = True
                    If MessageBox.Show("", "", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                        ConflictModeEnabled = True
                        If currentMode = VSMode.SmartON Then
                            SetMode(VSMode.SmartOFF)
                        ElseIf currentMode = VSMode.AlwaysON Then
                            SetMode(VSMode.AlwaysOFF)
                        End If
                    End If
                End If
            End If
            If windowHandle.ToString() = 0 Then
                ConflictWarningShown = False
            End If
        Else
            Dim windowHandle As Integer = CInt(NativeMethods.FindWindow(Nothing, ""))
            If Not windowHandle.ToString() = 0 And Not ConflictWarningShown Then
                ConflictWarningShown = True
                If currentMode = VSMode.SmartON Or currentMode = VSMode.AlwaysON Then
                    Me.TopMost = True
                    If MessageBox.Show("", "", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                        ConflictModeEnabled = True
                        If currentMode = VSMode.SmartON Then
                            SetMode(VSMode.SmartOFF)
                        ElseIf currentMode = VSMode.AlwaysON Then
                            SetMode(VSMode.AlwaysOFF)
                        End If
                    End If
                End If
            End If
            If windowHandle.ToString() = 0 Then
                ConflictWarningShown = False
            End If
        End If
    End Sub

    'Every fourth call brings the main window to the front or hides it
    Public Sub MainOnTop()
        ' These calls return without counting while a popup is open, blocked processes are pending
        ' or on-top is suspended, so they do not advance the cycle.
        If PopupIsOpen Or RecentBlockedProcesses.Count > 0 Or OnTopSuspended Then
            Exit Sub
        End If

        OnTopCounter += 1

        ' Starting from 0, calls one to three only increment the counter; the fourth call acts and
        ' sets the counter back to 0.
        If OnTopCounter = 4 Then
            ' The window is shown only when MainWindowMode equals the empty string; any other
            ' value hides it by setting its opacity to zero.
            If MainWindowMode = "" Then
                If HideInFullScreen Then
                    If FullScreenChecker.IsFullScreenAppRunning() Then
                        Me.Opacity = 0
                    Else
                        Me.TopMost = True
                        ' OpacityPercent is a percentage, so a value of 80 gives an Opacity of
                        ' 0.8.
                        Me.Opacity = OpacityPercent / 100
                        Me.BringToFront()
                    End If
                ElseIf KeepOnTop Then
                    Me.TopMost = True
                    Me.Opacity = OpacityPercent / 100
                    Me.BringToFront()
                End If
            Else
                Me.Opacity = 0
            End If
            OnTopCounter = 0
        End If
    End Sub

    'Watch the Start Menu folders for new items
    <PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
    Private Shared Sub WatchStartMenuFolders()
        ' Only Created is subscribed, and IncludeSubdirectories keeps its default of False, so
        ' only items created directly inside the watched folder raise the handler.
        Dim startWatcher As New FileSystemWatcher()
        startWatcher.Path = Environment.GetFolderPath(Environment.SpecialFolder.StartMenu).ToLower() & ""
        startWatcher.NotifyFilter = NotifyFilters.FileName Or NotifyFilters.DirectoryName Or NotifyFilters.LastWrite Or NotifyFilters.LastAccess
        AddHandler startWatcher.Created, AddressOf StartMenuItemCreated
        startWatcher.EnableRaisingEvents = True
        ' Keeping the watcher in the shared field leaves it reachable after this method returns.
        StartMenuFolderWatcher = startWatcher

        Dim otherWatcher As New FileSystemWatcher()
        ' The second watcher's path is chosen by the WindowsVersion comparison; its filter and
        ' handler are the same as the first watcher's.
        If WindowsVersion < "" Then
            otherWatcher.Path = ""
        Else
            otherWatcher.Path = ""
        End If
        otherWatcher.NotifyFilter = NotifyFilters.FileName Or NotifyFilters.DirectoryName Or NotifyFilters.LastWrite Or NotifyFilters.LastAccess
        AddHandler otherWatcher.Created, AddressOf StartMenuItemCreated
        otherWatcher.EnableRaisingEvents = True
        SecondFolderWatcher = otherWatcher
    End Sub

    'Ask the user about a new Start Menu item and delete it unless it is allowed
    Private Shared Sub StartMenuItemCreated(ByVal sender As Object, ByVal e As FileSystemEventArgs)
        ' A path that contains either fragment, compared in lower case, is skipped without a
        ' prompt.
        If Not (e.FullPath.ToLower().Contains("") Or e.FullPath.ToLower().Contains("")) Then
            ' A hidden topmost form owns the message box so the prompt stays above other windows;
            ' Using disposes that form once the user has answered.
            Using ownerForm As New Form()
                ownerForm.TopMost = True
                ' Any answer other than Yes deletes the item: a folder is removed recursively and
                ' a file is deleted, and if the item has already disappeared neither branch runs.
                ' FileSystemWatcher raises this event on a thread-pool thread, so the prompt does
                ' not run on the main form's thread.
                If MessageBox.Show(ownerForm, "" & e.Name & "", "", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) <> DialogResult.Yes Then
                    If Directory.Exists(e.FullPath) Then
                        Directory.Delete(e.FullPath, True)
                    ElseIf File.Exists(e.FullPath) Then
                        File.Delete(e.FullPath)
                    End If
                End If
            End Using
        End If
    End Sub

    'This function returns the current VS Mode
    Public Function GetMode() As VSMode
        ' Reads the mode straight from Configs each time, with no caching, so it reflects the
        ' latest value SetMode stored.
        Return Configs.CurrentVSMode
    End Function

    'Sub to set the VS mode
    Public Sub SetMode(ByVal VSMode As VSMode)

        'First store the current mode in the global var LastVSMode
        LastVSMode = GetMode()

        'Set the mode in a database
        Configs.CurrentVSMode = VSMode

        ' Both option handlers run after the new mode has been stored and before the UI is
        ' refreshed.
        HandleAutoReactivateOption()

        HandleNotifyOFFOption()

        'Do the heavyweight operations of updating the UI
        UpdateUIForModeChange(VSMode)

    End Sub

    'Update menustrip & tray icon according to VS mode
    Public Sub UpdateUIForModeChange(ByVal currentMode As VSMode)

        Try

            'No need to perform any action if Alert is flashing
            If BrasaVikIsFlashing = True Then
                ' While the alert is flashing, the icon and menus are left as they are, and a mode
                ' change made during that time is shown only by a later call.
                Exit Sub
            Else

                'Set tray icon to match BrasaVik mode
                If currentMode = Global.VSMode.Expired Then

                    ' Expired and DisableProtection leave ZeroPoint_Panel's colour unchanged.
                    Mode_PictureBox.Image = My.Resources.BrasaVikLocked
                    TrayIcon.Icon = My.Resources.ZeroPointInactive

                ElseIf currentMode = Global.VSMode.DisableProtection Then

                    Mode_PictureBox.Image = My.Resources.DisableEnableGreen
                    TrayIcon.Icon = My.Resources.ZeroPointInactive

                ElseIf currentMode = Global.VSMode.ScanAllow Then

                    Mode_PictureBox.Image = My.Resources.ScanAllowRed
                    TrayIcon.Icon = My.Resources.ZeroPointActive
                    ZeroPoint_Panel.BackColor = ColorTranslator.FromHtml("#FFF8E5")

                ElseIf currentMode = Global.VSMode.SmartON Or currentMode = Global.VSMode.AlwaysON Then

                    ' UpdateMenuItem later overrides this colour with green for SmartON, while
                    ' AlwaysON keeps the colour set here.
                    Mode_PictureBox.Image = My.Resources.BrasaVikSmartModeON
                    TrayIcon.Icon = My.Resources.ZeroPointActive
                    ZeroPoint_Panel.BackColor = ColorTranslator.FromHtml("#FF2442")

                Else

                    Mode_PictureBox.Image = My.Resources.BrasaVikSmartModeOFF
                    TrayIcon.Icon = My.Resources.ZeroPointIdle
                    ZeroPoint_Panel.BackColor = ColorTranslator.FromHtml("#F4780E")

                End If


                ' Without a window handle the menu update is skipped. BeginInvoke queues the
                ' update, so when called from another thread the menus may change after this
                ' method returns.
                If Me.IsHandleCreated Then
                    If Me.InvokeRequired Then
                        Me.BeginInvoke(New UpdateMenuItemDelegate(AddressOf UpdateMenuItem), currentMode)
                    Else
                        UpdateMenuItem(currentMode)
                    End If

                End If

            End If
        Catch excp As Exception
            DeveloperLog.LogError("exception in HandleBrasaVikModeChange:" & excp.Message & " stacktrace:" & excp.StackTrace)
        End Try

    End Sub


    ''' <summary>
    ''' Checks exactly one mode menu item for each mode; Expired matches no branch and leaves the
    ''' check marks as they were.
    ''' </summary>
    Public Sub UpdateMenuItem(ByVal currentMode As VSMode)

        Try

            'Change checked Menu item to show which Menu Item is toggled
            If currentMode = Global.VSMode.DisableProtection Then
                DisableToolStripMenuItem.Checked = True
                TrainingModeOnToolStripMenuItem.Checked = False
                IgnorePossibleMaliciousProcessesToolStripMenuItem.Checked = False
                AutomaticDetectionToolStripMenuItem.Checked = False
                AlwaysOnToolStripMenuItem.Checked = False
            ElseIf currentMode = Global.VSMode.Training Then
                DisableToolStripMenuItem.Checked = False
                TrainingModeOnToolStripMenuItem.Checked = True
                IgnorePossibleMaliciousProcessesToolStripMenuItem.Checked = False
                AutomaticDetectionToolStripMenuItem.Checked = False
                AlwaysOnToolStripMenuItem.Checked = False
            ElseIf currentMode = Global.VSMode.ScanAllow Then
                DisableToolStripMenuItem.Checked = False
                TrainingModeOnToolStripMenuItem.Checked = False
                IgnorePossibleMaliciousProcessesToolStripMenuItem.Checked = True
                AutomaticDetectionToolStripMenuItem.Checked = False
                AlwaysOnToolStripMenuItem.Checked = False
            ElseIf currentMode = Global.VSMode.SmartOFF Or currentMode = Global.VSMode.SmartON Then
                DisableToolStripMenuItem.Checked = False
                TrainingModeOnToolStripMenuItem.Checked = False
                IgnorePossibleMaliciousProcessesToolStripMenuItem.Checked = False
                AutomaticDetectionToolStripMenuItem.Checked = True
                AlwaysOnToolStripMenuItem.Checked = False
            ElseIf currentMode = Global.VSMode.AlwaysON Or currentMode = Global.VSMode.AlwaysOFF Then 'VS Always On mode and VS Always Off have the same menu appearances
                DisableToolStripMenuItem.Checked = False
                TrainingModeOnToolStripMenuItem.Checked = False
                IgnorePossibleMaliciousProcessesToolStripMenuItem.Checked = False
                AutomaticDetectionToolStripMenuItem.Checked = False
                AlwaysOnToolStripMenuItem.Checked = True
            End If
            ' Mirrors auto_enable_vs whatever the mode is.
            AutoReactivateToolStripMenuItem.Checked = auto_enable_vs
            If currentMode = Global.VSMode.SmartON Then
                ZeroPoint_Panel.BackColor = System.Drawing.ColorTranslator.FromHtml("#A6D209") 'GREEN
            ElseIf currentMode = Global.VSMode.SmartOFF Then
                ZeroPoint_Panel.BackColor = System.Drawing.ColorTranslator.FromHtml("#BEBEBE") 'GRAY
            End If

            'Show the ZeroPoint panel only in Smart mode
            If auto_hide_zeropoint_IfUNableToAnalyse And auto_do_not_disturb_enabled And Not ProtectionMode_Panel.Visible Then
                If currentMode = Global.VSMode.SmartOFF Or currentMode = Global.VSMode.SmartON Then
                    ZeroPoint_Panel.Show()
                    Exit Sub
                Else
                    ZeroPoint_Panel.Hide()
                    Exit Sub
                End If
            Else
                ZeroPoint_Panel.Hide()
                Exit Sub
            End If


        Catch excp As Exception
            DeveloperLog.LogError("exception in UpdateMenuItem:" & excp.Message & " stacktrace:" & excp.StackTrace)
        End Try

    End Sub

    'Autoactivation module
    Private Sub Autoactivate()

        'Obtain current mode
        Dim VSMode As VSMode
        Dim processes As Process()

        Try
            ' When the developer prompt flag is set, a mini prompt is shown and the mode is not
            ' changed.
            If ShowDeveloperPrompt Then

                OpenMiniPrompt("This is a developer log. Reset your PC please.", Nothing, 0, True)
                Exit Sub

            End If

            VSMode = GetMode()

            ' Every case exits the method. SmartON goes to SmartOFF, and AlwaysON and AlwaysOFF
            ' swap with each other, while ScanAllow matches no case and is left alone.
            Select Case VSMode
                Case Global.VSMode.Expired
                    'If trial has expired then VS should not reactivate automatically
                    Exit Sub

                Case Global.VSMode.DisableProtection
                    'If user actively disabled VS then VS should not reactivate automatically
                    ModeToolTip.SetToolTip(Mode_PictureBox, "")
                    Exit Sub

                Case Global.VSMode.Training
                    'If user is already in training mode then VS should not reactivate automatically
                    ModeToolTip.SetToolTip(Mode_PictureBox, "")
                    Exit Sub

                Case Global.VSMode.SmartON
                    'Toggle Smart Mode to Off
                    SetMode(Global.VSMode.SmartOFF)
                    Exit Sub

                Case Global.VSMode.AlwaysOFF
                    SetMode(Global.VSMode.AlwaysON)
                    Exit Sub

                Case Global.VSMode.AlwaysON
                    SetMode(Global.VSMode.AlwaysOFF)
                    Exit Sub

                ' SmartOFF returns to SmartON only if Utilities.BrowserProcessIsRunning finds a
                ' browser in the process snapshot; otherwise only the tooltip changes.
                Case Global.VSMode.SmartOFF
                    'Turn Smart Mode back on while a browser is running
                    processes = Process.GetProcesses()
                    If Utilities.BrowserProcessIsRunning(processes) Then
                        SetMode(Global.VSMode.SmartON)
                        Exit Sub
                    Else
                        ModeToolTip.SetToolTip(Mode_PictureBox, "")
                        Exit Sub
                    End If

            End Select
        Catch excp As Exception
            DeveloperLog.LogError("" & excp.Message & "" & excp.StackTrace)
        End Try

    End Sub

    'Hide progress bar/image
    Public Sub HideProgressBar()
        ' Does nothing when the progress panel is already hidden. Invoke waits until
        ' SwitchOFFTabLocked has finished on the panel's thread.
        If ProtectionMode_Panel.Visible = True Then

            If ProtectionMode_Panel.InvokeRequired Then
                ProtectionMode_Panel.Invoke(New MethodInvoker(AddressOf SwitchOFFTabLocked))
            Else
                SwitchOFFTabLocked()
            End If

        End If
    End Sub

    'Hide the progress bar panel (Protectionmode_Panel)
    Private Sub SwitchOFFTabLocked()

        ProtectionMode_Panel.Hide()

        ' Restores ZeroPoint_Panel only if it was visible when the progress panel was shown; this
        ' step never hides it.
        If ZeroPointWasVisible Then
            ZeroPoint_Panel.Visible = True
        End If
    End Sub

    Public Sub ShowProgressBar()

        ' Unlike HideProgressBar, this runs even when the progress panel is already visible.
        If Not ProtectionMode_Panel.InvokeRequired Then
            SwitchONTabLocked()
        Else
            ProtectionMode_Panel.Invoke(New MethodInvoker(AddressOf SwitchONTabLocked))
        End If

    End Sub

    'Show & update the progress bar panel (Protectionmode_Panel)
    Private Sub SwitchONTabLocked()
        ' The state has to be captured before hiding. A second call while the progress panel is
        ' still showing captures the already-hidden state, so the panel stays hidden after
        ' HideProgressBar.
        ZeroPointWasVisible = ZeroPoint_Panel.Visible
        ZeroPoint_Panel.Visible = False
        ProtectionMode_Panel.Refresh()
        ProtectionMode_Panel.Show()

    End Sub

End Class
