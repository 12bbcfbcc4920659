' Runs a loop that checks the current VSMode every quarter second and, unless the mode is Expired,
' DisableProtection or Training, decides whether it should switch, based on the foreground
' window's process and the running processes. When the loop runs off the UI thread, work that
' touches the form is queued to that thread with BeginInvoke, so ToggleVSInSmartMode and
' CheckForConflictingWindow run on the form's thread. Closing the form, directly or through a
' session end, writes the mode, theme, power and flag settings to VSSettings and then disposes the
' tray icon. InitializePowerMonitoring picks one of two process watchers by OS version and never
' creates the same watcher twice.
Imports Microsoft.Win32

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ' Global Variables '''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private newProcessWatcher As NewProcessHandler
    ''' <summary>
    ''' InitializePowerMonitoring sets one of these two watchers, chosen by version; once a watcher
    ''' is set, later calls for that version return False.
    ''' </summary>
    Private newProcessWatcherXP As NewProcessHandlerXP

    ''' <summary>
    ''' Guards the browser prompt in ToggleVSInSmartMode against re-entry. It is set before the
    ''' modal MessageBox and cleared afterwards, so calls queued by BeginInvoke that run while the
    ''' box pumps messages skip the prompt.
    ''' </summary>
    Dim checkProtectedProcessAgain As Boolean
    ''' <summary>
    ''' Set to True when more than one instance is counted, so the helper processes are killed once,
    ''' when the count drops back to one, and not on every check while a single instance runs.
    ''' </summary>
    Dim multipleInstancesFound As Boolean
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    ' MAIN FORM CLOSING EVENT PROCEDURE
    Private Sub Main_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Any failure while saving is shown, logged, and then ends the process with exit code -1.
        Try
            ' The form is being closed: store the settings and release resources.
            power_proc_flag = True

            ' Hide the tray icon first
            TrayIcon.Visible = False
            ' Opacity 0 hides the window at once while the settings are still being written.
            Me.Opacity = 0

            ' Store latest VS Mode
            Dim m_State As VSMode = GetMode()
            ' The mode is stored as its integer value, so reordering the VSMode enum would change
            ' the meaning of numbers already saved.
            VSSettings.IntegerItem(TranslateMessage("", 7)) = CInt(m_State)

            ' Store latest theme choice
            VSSettings.StringItem(TranslateMessage("", 8)) = theme_file

            ' Store latest power options
            VSSettings.IntegerItem(TranslateMessage("", 6)) = power_proc_interval
            VSSettings.IntegerItem(TranslateMessage("", 8)) = power_proc_delay

            ' Store BOOLEAN settings 
            VSSettings.BooleanItem(TranslateMessage("", 2)) = CheckSignerCert
            VSSettings.BooleanItem(TranslateMessage("", 4)) = Debug_Admin_Flag
            VSSettings.BooleanItem(TranslateMessage("", 0)) = Enforce_Windows_Certstore_Updated

            ' Store DATE settings
            VSSettings.DateTimeItem(TranslateMessage("", 3)) = Last_Cert_Store_Update

            ' The tray icon is disposed on both the success path and the failure path.
            TrayIcon.Dispose()
        Catch ex As Exception
            MessageBox.Show(TranslateMessage("closing program window", 3) & Environment.NewLine & ex.Message, TranslateMessage("closing program window", 5))
            DeveloperLog.LogError(TranslateMessage("closing program window", 7) & ex.Message & TranslateMessage("closing program window", 4) & ex.StackTrace)
            TrayIcon.Dispose()
            Environment.Exit(-1)
        End Try
    End Sub

    ' MAIN FORM SESSION END EVENT PROCEDURE (USER LOGGING OFF)
    Private Sub Main_SessionEnding(sender As Object, e As SessionEndingEventArgs)
        ' With no Handles clause, this runs only if it is attached with AddHandler, for example to
        ' the SessionEnding event of the imported Microsoft.Win32 SystemEvents. Closing here sends
        ' the log-off path through Main_FormClosing, so the settings are saved.
        Quick_Exit = False

        ' The session is ending because of a log off, reboot or shutdown, so close the form (the settings are saved while closing).
        power_proc_flag = True
        Me.Close()

    End Sub

    ' PROGRAM INITIALIZATION FUNCTIONS
    Private Function InitializePowerMonitoring() As Boolean
        ' Returns True if a new process watcher was created (old one for XP, new one for other OSs)

        If VersionString < TranslateMessage("6.1", 3) Then
            ' Initialize XP-based process watcher
            If newProcessWatcherXP IsNot Nothing Then Return False
            ' Reaching this line means no XP watcher exists yet; keeping it in the field makes
            ' later calls return False.
            newProcessWatcherXP = New NewProcessHandlerXP(10)
            Return True
        Else
            ' Initialize newer process watcher
            If newProcessWatcher IsNot Nothing Then Return False
            ' As above for the newer watcher, which is used when VersionString does not compare
            ' below "6.1".
            newProcessWatcher = New NewProcessHandler(10)
            Return True
        End If
    End Function


    ' PROCESS MONITORING
    <System.Security.Permissions.EnvironmentPermission(System.Security.Permissions.SecurityAction.Demand, Unrestricted:=True)>
    Public Sub MonitorProcess()

        ' Two counters, each round takes 0.25 sec

        Dim iterator As Integer = 0           ' This one is to run regular monitoring tasks
        ' iterator cycles through 1..4 and extIterator through 1..30; both start at 0, so the
        ' first cycle is one round longer.
        Dim extIterator As Integer = 0        ' This one is to count down the extended expiry time

        ' A failing round is logged; monitoring goes on with the next round
        While True
            ' Continue While and any exception skip the counter updates at the bottom, so the
            ' counters advance only on rounds that finish.
            Try

                ' The sleep comes first, so every round waits 250 ms, including rounds skipped by
                ' mode, and the loop never spins freely.
                Threading.Thread.Sleep(250)

                ' First we monitor VS mode (i.e. completely disabled or in training mode)
                ' Only execute the code below for the modes that require it

                Dim mode As VSMode = GetMode()

                ' In these modes the round ends here: no mode switching, no window checks, no file
                ' deletion, no instance counting, and the counters stay put.
                If mode = VSMode.Expired Or mode = VSMode.DisableProtection Or mode = VSMode.Training Then
                    ' Nothing to do, VS is either Expired, Disabled or in "Training Mode"
                    Continue While
                End If

                ' Check the foreground and running processes to see if the VS Mode should be changed
                If InvokeRequired Then
                    ' BeginInvoke queues the call on the UI thread and returns at once, so the
                    ' loop does not wait for the check or for any prompt it shows. The mode passed
                    ' is the one read this round and may be outdated by the time the call runs.
                    BeginInvoke(New ToggleVSInSmartModeDelegate(AddressOf ToggleVSInSmartMode), mode)
                Else
                    ToggleVSInSmartMode(mode)
                End If
                If InvokeRequired Then
                    BeginInvoke(New CheckForProgramsAndFeaturesDelegate(AddressOf CheckForConflictingWindow), mode)
                Else
                    CheckForConflictingWindow(mode)
                End If
                ' iterator equals 4 once per four finished rounds, about once a second.
                If iterator = 4 Then
                    If InvokeRequired Then
                        BeginInvoke(New MainOnTopDelegate(AddressOf MainOnTop))
                    Else
                        MainOnTop()
                    End If
                End If

                ' A pending path is deleted on the next round and then cleared, so each path is
                ' deleted once. If Delete throws, the field stays set and deletion is retried next
                ' round after the error is logged.
                If last_cmd_line_param Is Nothing Then
                Else
                    System.IO.File.Delete(last_cmd_line_param)
                    last_cmd_line_param = Nothing
                End If

                ' Find out when the other instances have finished
                If iterator = 2 Or iterator = 4 Then
                    ' Counted when iterator is 2 or 4, which is twice per four-round cycle.
                    Dim instanceCount As Integer = Process.GetProcessesByName(TranslateMessage("", 6)).Length

                    If instanceCount > 1 Then
                        multipleInstancesFound = True
                    End If

                    ' Example: counts of 2, 2 and 1 set the latch on the first check and trigger
                    ' the kill on the third. A count that stays at 1 the whole time never triggers
                    ' it.
                    If instanceCount = 1 And multipleInstancesFound Then
                        multipleInstancesFound = False

                        ' Only one instance is left, so end the helper processes
                        Dim subroutine As Process
                        Dim subroutineCollection() As Process = Process.GetProcessesByName(TranslateMessage("", 2))
                        For Each subroutine In subroutineCollection
                            ' Kill can throw if a process has already exited. The exception skips
                            ' the rest of this round, and because the latch was already cleared,
                            ' the kill is not retried.
                            subroutine.Kill()
                        Next
                    End If

                End If


                ' Every 30 rounds deduct one unit from the extended expiry time
                If extIterator = 30 AndAlso extExpiredTime > 0 Then
                    ' extIterator hits 30 once per 30 finished rounds, about every 7.5 seconds
                    ' plus work time, so each unit lasts about that long. The first decrement
                    ' comes after 31 rounds because the counter starts at 0, and the value never
                    ' drops below zero.
                    extExpiredTime -= 1
                End If

                iterator += 1
                extIterator += 1
                ' Both counters wrap to 1, not 0, so 0 occurs only on the first pass.
                If iterator > 4 Then iterator = 1
                If extIterator > 30 Then extIterator = 1


            Catch exc As Exception
                ' Errors are only logged, and While True has no exit, so MonitorProcess runs for
                ' the life of its thread. Because it sleeps in a loop forever, it must not run on
                ' the UI thread.
                DeveloperLog.LogError(TranslateMessage("Monitoring", 2) & exc.Message & TranslateMessage("Monitoring", 3) & exc.StackTrace)
            End Try
        End While

    End Sub

    ' FUNCTION TO SEE IF VS MODE CHANGES ARE NEEEDED
    Private Sub ToggleVSInSmartMode(ByVal m_curr_mode As VSMode)
        ' While quick_exit_flag is set, the usual Smart mode logic is replaced by a check that
        ' offers to turn protection back on when a listed browser is in the foreground.
        If quick_exit_flag Then
            ' exit_cmd_pause stays True after the user answers No, which stops further prompts
            ' until it is cleared.
            If browser_check_flag And Not exit_cmd_pause And Not checkProtectedProcessAgain Then
                checkProtectedProcessAgain = True

                ' Names are lowercased before comparing, so browser_proc_1 to browser_proc_34
                ' match only if they hold lowercase names.
                Dim foregroundName As String = Utilities.GetForegroundProcessName().ToLower()
                If foregroundName = browser_proc_1 Or foregroundName = browser_proc_2 Or foregroundName = browser_proc_3 Or foregroundName = browser_proc_4 Or
                    foregroundName = browser_proc_5 Or foregroundName = browser_proc_6 Or foregroundName = browser_proc_7 Or foregroundName = browser_proc_8 Or
                    foregroundName = browser_proc_9 Or foregroundName = browser_proc_10 Or foregroundName = browser_proc_11 Or foregroundName = browser_proc_12 Or
                    foregroundName = browser_proc_13 Or foregroundName = browser_proc_14 Or foregroundName = browser_proc_15 Or foregroundName = browser_proc_16 Or
                    foregroundName = browser_proc_17 Or foregroundName = browser_proc_18 Or foregroundName = browser_proc_19 Or foregroundName = browser_proc_20 Or
                    foregroundName = browser_proc_21 Or foregroundName = browser_proc_22 Or foregroundName = browser_proc_23 Or foregroundName = browser_proc_24 Or
                    foregroundName = browser_proc_25 Or foregroundName = browser_proc_26 Or foregroundName = browser_proc_27 Or foregroundName = browser_proc_28 Or
                    foregroundName = browser_proc_29 Or foregroundName = browser_proc_30 Or foregroundName = browser_proc_31 Or foregroundName = browser_proc_32 Or
                    foregroundName = browser_proc_33 Or foregroundName = browser_proc_34 Then

                    ' If a listed browser is in the foreground and the mode is neither SmartOFF
                    ' nor AlwaysOFF, the quick-exit state simply ends without a prompt.
                    If m_curr_mode = VSMode.SmartOFF Or m_curr_mode = VSMode.AlwaysOFF Then
                        ' Keep always on top while the user is asked
                        TopMost = True
                        ' Yes clears both flags and switches to the matching ON mode, SmartOFF to
                        ' SmartON or AlwaysOFF to AlwaysON. No leaves the mode off and sets
                        ' exit_cmd_pause.
                        If MessageBox.Show(TranslateMessage("ToggleVSInSmartMode", 2), TranslateMessage("ToggleVSInSmartMode", 4), MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = Windows.Forms.DialogResult.Yes Then
                            quick_exit_flag = False
                            exit_cmd_pause = False
                            If m_curr_mode = VSMode.SmartOFF Then
                                SetMode(VSMode.SmartON)
                            ElseIf m_curr_mode = VSMode.AlwaysOFF Then
                                SetMode(VSMode.AlwaysON)
                            End If
                        Else
                            exit_cmd_pause = True
                        End If
                    Else
                        quick_exit_flag = False
                    End If
                End If

                ' Cleared whether or not a prompt was shown, so a later call can check again.
                checkProtectedProcessAgain = False
            End If
        Else
            Select Case m_curr_mode
                Case VSMode.SmartOFF
                    ' In SmartOFF, the mode switches on at once when both the trigger flag and the
                    ' allowed flag are set and block_smart_on is not set. Otherwise it switches on
                    ' when any browser process is running.
                    If Not block_smart_on And smart_trigger_flag And smart_allowed_flag Then
                        SetMode(VSMode.SmartON)
                    Else
                        If Not block_smart_on And Utilities.BrowserProcessIsRunning(Process.GetProcesses()) Then
                            SetMode(VSMode.SmartON)
                        End If
                        ' This foreground check ignores block_smart_on, so a listed browser in the
                        ' foreground turns SmartON on even when the running-process check was
                        ' blocked.
                        If browser_check_flag Then
                            Dim foregroundName As String = Utilities.GetForegroundProcessName().ToLower()
                            If foregroundName = browser_proc_1 Or foregroundName = browser_proc_2 Or foregroundName = browser_proc_3 Or foregroundName = browser_proc_4 Or
                                foregroundName = browser_proc_5 Or foregroundName = browser_proc_6 Or foregroundName = browser_proc_7 Or foregroundName = browser_proc_8 Or
                                foregroundName = browser_proc_9 Or foregroundName = browser_proc_10 Or foregroundName = browser_proc_11 Or foregroundName = browser_proc_12 Or
                                foregroundName = browser_proc_13 Or foregroundName = browser_proc_14 Or foregroundName = browser_proc_15 Or foregroundName = browser_proc_16 Or
                                foregroundName = browser_proc_17 Or foregroundName = browser_proc_18 Or foregroundName = browser_proc_19 Or foregroundName = browser_proc_20 Or
                                foregroundName = browser_proc_21 Or foregroundName = browser_proc_22 Or foregroundName = browser_proc_23 Or foregroundName = browser_proc_24 Or
                                foregroundName = browser_proc_25 Or foregroundName = browser_proc_26 Or foregroundName = browser_proc_27 Or foregroundName = browser_proc_28 Or
                                foregroundName = browser_proc_29 Or foregroundName = browser_proc_30 Or foregroundName = browser_proc_31 Or foregroundName = browser_proc_32 Or
                                foregroundName = browser_proc_33 Or foregroundName = browser_proc_34 Then
                                SetMode(VSMode.SmartON)
                            End If
                        End If
                    End If

                Case VSMode.SmartON
                    ' SmartON drops back to SmartOFF once no browser process is running, unless
                    ' block_smart_off is set.
                    If Not block_smart_off And Not Utilities.BrowserProcessIsRunning(Process.GetProcesses()) Then
                        SetMode(VSMode.SmartOFF)
                    End If

                Case VSMode.AlwaysOFF
                    ' AlwaysOFF changes only when a listed browser is in the foreground, and then
                    ' it becomes AlwaysON. Modes without a Case here, such as AlwaysON, are left
                    ' unchanged.
                    If browser_check_flag Then
                        Dim foregroundName As String = Utilities.GetForegroundProcessName().ToLower()
                        If foregroundName = browser_proc_1 Or foregroundName = browser_proc_2 Or foregroundName = browser_proc_3 Or foregroundName = browser_proc_4 Or
                            foregroundName = browser_proc_5 Or foregroundName = browser_proc_6 Or foregroundName = browser_proc_7 Or foregroundName = browser_proc_8 Or
                            foregroundName = browser_proc_9 Or foregroundName = browser_proc_10 Or foregroundName = browser_proc_11 Or foregroundName = browser_proc_12 Or
                            foregroundName = browser_proc_13 Or foregroundName = browser_proc_14 Or foregroundName = browser_proc_15 Or foregroundName = browser_proc_16 Or
                            foregroundName = browser_proc_17 Or foregroundName = browser_proc_18 Or foregroundName = browser_proc_19 Or foregroundName = browser_proc_20 Or
                            foregroundName = browser_proc_21 Or foregroundName = browser_proc_22 Or foregroundName = browser_proc_23 Or foregroundName = browser_proc_24 Or
                            foregroundName = browser_proc_25 Or foregroundName = browser_proc_26 Or foregroundName = browser_proc_27 Or foregroundName = browser_proc_28 Or
                            foregroundName = browser_proc_29 Or foregroundName = browser_proc_30 Or foregroundName = browser_proc_31 Or foregroundName = browser_proc_32 Or
                            foregroundName = browser_proc_33 Or foregroundName = browser_proc_34 Then
                            SetMode(VSMode.AlwaysON)
                        End If
                    End If
            End Select
        End If
    End Sub

End Class
