' Tray-side behaviour of the main shield form: it sets which tray menu items are visible, opens
' the settings, user and mini prompt windows, places the shield window on screen, and snapshots
' running process ids. While a user prompt is up, a blink timer alternates an alert look and a
' saved look on the shield image, tray icon and status panel for a counted number of cycles, then
' reapplies the current mode's look. Three timers change the protection mode. An idle timer
' switches to Training and back, a reactivate timer turns an OFF mode back ON, and a notify-off
' timer asks the user to turn protection back on.
Partial Public Class Main
    Inherits Form

    ''' <summary>
    ''' Holds the last HowItWorks window created; each call to ShowHowItWorks replaces it with a new
    ''' instance.
    ''' </summary>
    Private howItWorksForm As HowItWorks


    ''' <summary>
    ''' Image, icon and panel colour captured by StartBlinkTimer before blinking starts, so that
    ''' every second tick can put them back.
    ''' </summary>
    Private savedModeImage As Image
    Private savedTrayIcon As Icon
    Private savedStatusColor As Color
    ''' <summary>
    ''' True when the next blink tick should show the alert look; it is flipped at the end of every
    ''' tick.
    ''' </summary>
    Private showAlertImage As Boolean
    ''' <summary>
    ''' Copy of the remaining cycle count, read from BlinkTimer.Tag on each tick; the Tag is where
    ''' the count is kept between ticks.
    ''' </summary>
    Private blinksLeft As Integer
    'AutoActivate Trackers
    Private modeBeforeTraining As VSMode
    ''' <summary>
    ''' True only while Training was entered by the idle timer; HandleNotifyOFFOption does not arm
    ''' its timer while this is set.
    ''' </summary>
    Private trainingOnIdle As Boolean
    ''' <summary>
    ''' OFF mode seen when the reactivate timer was armed; ReactivateTimerElapsed chooses the ON
    ''' mode from it.
    ''' </summary>
    Private modeBeforeReactivate As VSMode
    'NotifyOFF Tracker

    Private Sub TrayContextMenu_Opening(m As Object, o As System.ComponentModel.CancelEventArgs) Handles Me.FormClosing
        PopupIsOpen = True

        ' With eh set, the full item set is shown and eo hides or shows all six mode switches
        ' together; without eh, only the AutoActivate and On switches are visible among them.
        If eh Then
            bgHide1.Visible = False
            bgShow1.Visible = True
            bgShow2.Visible = True
            msVSStatus.Visible = True

            If eo Then
                msSwitchOff.Visible = False
                msSwitchOn.Visible = False
                msSwitchTraining.Visible = False
                msSwitchRunSmart.Visible = False
                msSwitchDisableProtection.Visible = False
                msSwitchAutoActivate.Visible = False
            Else
                msSwitchOff.Visible = True
                msSwitchOn.Visible = True
                msSwitchTraining.Visible = True
                msSwitchRunSmart.Visible = True
                msSwitchDisableProtection.Visible = True
                msSwitchAutoActivate.Visible = True
            End If
        Else
            bgHide1.Visible = True
            msSwitchAutoActivate.Visible = True
            msSwitchOn.Visible = True
            msSwitchOff.Visible = False
            msSwitchTraining.Visible = False
            msSwitchRunSmart.Visible = False
            msSwitchDisableProtection.Visible = False
            bgShow3.Visible = True
            bgShow1.Visible = False
            msVSStatus.Visible = True
            msOptions.Visible = True
            bgShow2.Visible = True
        End If

        If GetMode() = VSMode.DisableProtection And eh = True Then
            bgShow1.Visible = True
        End If
        ' The status text follows the form's opacity: any value above zero uses gs.ut, and zero
        ' uses gs.uu.
        If Me.Opacity > 0 Then
            msVSStatus.Text = gs.ut
        Else
            msVSStatus.Text = gs.uu
        End If
    End Sub

    ''' <summary>
    ''' A new window is created on each call, so repeated calls can leave several open; _Main gives
    ''' it a reference back to this form.
    ''' </summary>
    Private Sub ShowHowItWorks()
        howItWorksForm = New HowItWorks
        howItWorksForm._Main = Me
        howItWorksForm.Show()
    End Sub

    ''' <summary>
    ''' Shows the mini prompt modelessly, so the caller continues at once; CloseMiniPrompt later
    ''' closes the same instance held in MiniPromptForm.
    ''' </summary>
    Public Sub OpenMiniPrompt(miniPromptMessage As String, processItem As ProcessItem, VirusTotalEngineCount As Integer, showVirusTotalPanel As Boolean)
        MiniPromptForm = New MiniPrompt(miniPromptMessage, processItem, VirusTotalEngineCount, showVirusTotalPanel)
        MiniPromptForm._Main = Me
        MiniPromptForm.Show()
    End Sub

    ''' <summary>
    ''' OpenMiniPrompt must have run first so that MiniPromptForm refers to a window.
    ''' </summary>
    Public Sub CloseMiniPrompt()
        MiniPromptForm.Close()
    End Sub

    ''' <summary>
    ''' The settings dialog opens directly only when no settings password is set; otherwise
    ''' OpenPassword is called with gs.nq. PopupIsOpen stays True for the whole modal dialog and is
    ''' cleared after it closes.
    ''' </summary>
    Public Sub OpenSettings()
        PopupIsOpen = True
        If settingsPassword = "" Then
            Using p1 As New Settings
                p1._Main = Me
                p1.ShowDialog()
            End Using
        Else
            OpenPassword(gs.nq)
        End If

        PopupIsOpen = False
    End Sub

    ''' <summary>
    ''' Shows the user prompt modally and returns the user's choice through the ByRef allows
    ''' argument. Blinking starts only when the mode is neither SmartOFF nor AlwaysOFF, the timer is
    ''' not already running and the process was not dropped. It is stopped once the dialog closes.
    ''' </summary>
    Public Sub OpenUserPrompt(newProcess As ProcessItem, ByRef allows As Boolean, dropped As Boolean)
        PopupIsOpen = True
        If fr Then
            ShowProgressBar()
        End If
        If GetMode() = VSMode.SmartOFF = False And GetMode() = VSMode.AlwaysOFF = False And BlinkTimer.Enabled = False And dropped = False Then
            StartBlinkTimer()
        End If
        Using wProceedForm As New UserPrompt(newProcess, allows, dropped)
            ' dropped has already been passed to the UserPrompt constructor; because it is ByVal,
            ' clearing it here stays local to this method.
            dropped = False
            wProceedForm._Main = Me
            wProceedForm.ShowDialog()
            ' The choice is read before the Using block disposes the form.
            allows = wProceedForm.allows
        End Using
        StopBlinkTimer()
        PopupIsOpen = False
    End Sub

    ''' <summary>
    ''' Puts the shield at the bottom-right of the working area of the screen containing point
    ''' (0,0), 18 pixels in from the right edge, and saves that position. Example: a 1920x1040 area
    ''' and a 200x100 form give left 1702 and top 940.
    ''' </summary>
    Public Sub AutoPositionShield()
        bgShow2.Checked = False
        fy = False

        Dim screenHeight, screenWidth As Integer
        Dim p1 As New Point(0, 0)
        Dim w As Rectangle = Screen.GetWorkingArea(p1)

        screenHeight = w.Height - Me.Height
        screenWidth = w.Width - Me.Width - 18

        shieldTop = screenHeight
        shieldLeft = screenWidth
        Me.Location = New Point(shieldLeft, shieldTop)
    End Sub

    ''' <summary>
    ''' Reuses the saved shieldTop and shieldLeft, but falls back to the bottom-right corner,
    ''' without the 18-pixel margin, when either one lies outside 0 to the area size minus the form
    ''' size. Example: with a 1920x1040 area and a 200x100 form, a shieldLeft of 1800 exceeds 1720,
    ''' so the form moves to 1720, 940.
    ''' </summary>
    Public Sub ManualPostionShield()
        Dim screenHeight, screenWidth As Integer
        Dim p1 As New Point(0, 0)
        Dim w As Rectangle = Screen.GetWorkingArea(p1)

        screenHeight = w.Height - Me.Height
        screenWidth = w.Width - Me.Width
        If shieldTop < 0 Or shieldTop > screenHeight Or shieldLeft < 0 Or shieldLeft > screenWidth Then
            shieldTop = screenHeight
            shieldLeft = screenWidth
        End If
        Me.Location = New Point(shieldLeft, shieldTop)
    End Sub

    ''' <summary>
    ''' Reads a program path from a current-user registry value opened read-only. It adds that path
    ''' to the Settings snapshot as a ProcessItem with PID 0, the lowercased file name and path, and
    ''' the file's SHA-256.
    ''' </summary>
    Private Sub AddRegisteredProgramToProcessList()
        Dim registry1 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(gs.uv, False)
        Dim oValue As Object
        Dim fileSHA256 As String
        oValue = registry1.GetValue(gs.uw)
        If oValue Is Nothing = False Then
            fileSHA256 = BrasaVikService.GetSHA256(CStr(oValue))
            If String.IsNullOrEmpty(CStr(oValue)) = False Then
                ' The last backslash-separated segment is taken as the file name; a path with no
                ' backslash gives the whole string.
                Dim pathParts As String() = oValue.Split(New Char() {"\"c})
                Dim dll As String = pathParts(pathParts.Length - 1)
                Dim pid As Integer = 0
                Dim w1 As New ProcessItem(pid, dll.ToLower, oValue.ToString.ToLower, fileSHA256, Nothing)
                Settings.AddToSnapshot(w1)
            End If
        End If
    End Sub

    <System.Security.Permissions.EnvironmentPermissionAttribute(System.Security.Permissions.SecurityAction.Demand, Unrestricted:=True)>
    Public Sub InitializePIDTracker()
        startupProcessIds.Clear()
        Dim processes() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcesses
        For n1 As Integer = 0 To processes.Length - 1
            Dim w1 As System.Diagnostics.Process = processes(n1)
            startupProcessIds.Add(CStr(w1.Id))
        Next
    End Sub

    <System.Security.Permissions.EnvironmentPermissionAttribute(System.Security.Permissions.SecurityAction.Demand, Unrestricted:=True)>
    Public Sub InitializeRundll32Tracker()
        rundll32ProcessIds.Clear()
        Dim processes() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessesByName(gs.vd)
        For n1 As Integer = 0 To processes.Length - 1
            Dim w1 As System.Diagnostics.Process = processes(n1)
            rundll32ProcessIds.Add(CStr(w1.Id))
        Next
    End Sub

    <System.Security.Permissions.EnvironmentPermissionAttribute(System.Security.Permissions.SecurityAction.Demand, Unrestricted:=True)>
    Public Sub UpdateCheck()
        Try
            If Utilities.CheckForInternetConnection() Then
                Dim request1 As System.Net.HttpWebRequest = CType(System.Net.WebRequest.Create(gs.vc), System.Net.HttpWebRequest)
                Dim response1 As System.Net.HttpWebResponse = CType(request1.GetResponse, System.Net.HttpWebResponse)
                Dim reader1 As New System.IO.StreamReader(response1.GetResponseStream)
                Dim check1 As String = reader1.ReadToEnd
                reader1.Close()
                response1.Close()
                If check1.Length <= 5 And check1.Contains(currentVersion) = False Then
                    If MessageBox.Show(gs.va, gs.vb, System.Windows.Forms.MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                        Process.Start(gs.vc)
                        TrayNotifyIcon.Dispose()
                        Environment.Exit(-1)
                    End If
                Else
                    If ignoreUpdateNotify = False Then
                        MessageBox.Show(gs.va, gs.uz, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    End If
                End If
            Else
                If ignoreUpdateNotify = False Then
                    MessageBox.Show(gs.vb, gs.va)
                End If
            End If
        Catch ex1 As System.Net.WebException
            DeveloperLog.LogError(gs.va & ex1.Message & gs.vg & ex1.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing while already flashing, so the saved look is captured only once, before any
    ''' alert image is applied. The Tag is loaded with blinkCount as the number of alert/normal
    ''' cycles.
    ''' </summary>
    Private Sub StartBlinkTimer()
        If BrasaVikIsFlashing = False Then
            savedModeImage = bgBrasaVik3.Image
            savedTrayIcon = TrayNotifyIcon.Icon
            savedStatusColor = StatusPanel.BackColor
            BlinkTimer.Tag = blinkCount
            showAlertImage = True
            BrasaVikIsFlashing = True
            BlinkTimer.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Does nothing when the timer is already off; otherwise the look is rebuilt through
    ''' UpdateUIForModeChange for the current mode rather than from the saved values.
    ''' </summary>
    Public Sub StopBlinkTimer()
        If BlinkTimer.Enabled = False Then
            Return
        End If
        BrasaVikIsFlashing = False
        BlinkTimer.Enabled = False
        UpdateUIForModeChange(GetMode)
    End Sub

    ''' <summary>
    ''' Alert ticks set the alert image, the alert icon and colour gs.nn. The next tick restores the
    ''' saved look and counts one cycle down. Example: with a Tag of 3, six ticks run and the sixth
    ''' calls StopBlinkTimer.
    ''' </summary>
    Private Sub BlinkTimer_Tick(sender As Object, e As EventArgs)
        blinksLeft = CInt(BlinkTimer.Tag)
        If showAlertImage Then
            bgBrasaVik3.Image = am.ts
            TrayNotifyIcon.Icon = am.tt
            StatusPanel.BackColor = System.Drawing.ColorTranslator.FromHtml(gs.nn)
        Else
            bgBrasaVik3.Image = savedModeImage
            TrayNotifyIcon.Icon = savedTrayIcon
            StatusPanel.BackColor = savedStatusColor
            blinksLeft -= 1
            BlinkTimer.Tag = blinksLeft
            If blinksLeft = 0 Then
                StopBlinkTimer()
            End If
        End If
        showAlertImage = Not showAlertImage
    End Sub

    ''' <summary>
    ''' Runs only when trainingOnIdleEnabled is set. From the four ON/OFF modes, idle time above
    ''' idleSecondsBeforeTraining saves the mode and switches to Training; once idle time falls
    ''' below the threshold, the saved mode comes back. Example: with a threshold of 300, an idle
    ''' time of 301 switches, while exactly 300 neither switches nor restores.
    ''' </summary>
    Private Sub AutoActivateTimer_Tick(sender As Object, e As EventArgs)
        If trainingOnIdleEnabled = False Then
            Return
        End If
        Dim modeState As VSMode

        If trainingOnIdle Then
            If Utilities.GetIdleSeconds < idleSecondsBeforeTraining Then
                trainingOnIdle = False
                SetMode(modeBeforeTraining)
            End If
        Else
            modeState = GetMode()
            If modeState = VSMode.AlwaysON Or modeState = VSMode.AlwaysOFF Or modeState = VSMode.SmartOFF Or modeState = VSMode.SmartON Then
                If Utilities.GetIdleSeconds > idleSecondsBeforeTraining Then
                    modeBeforeTraining = modeState
                    trainingOnIdle = True
                    SetMode(VSMode.Training)
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Any running countdown is cancelled first, so each call restarts it. When auto_enable_vs is
    ''' set and the mode is AlwaysOFF or SmartOFF, the timer is armed; for example, 30
    ''' reactivateSeconds gives an interval of 30000 ms.
    ''' </summary>
    Public Sub HandleAutoReactivateOption()
        'AutoReactivate Option Handling
        If reactivateTimer.Enabled = True Then : reactivateTimer.Enabled = False : End If
        If auto_enable_vs Then
            Dim state As VSMode
            state = GetMode()
            If state = VSMode.AlwaysOFF Or state = VSMode.SmartOFF Then
                modeBeforeReactivate = state 'Store current mode state before timer restores protection
                reactivateTimer.Interval = reactivateSeconds * 1000 '1000ms/sec
                reactivateTimer.Enabled = True
                ey = False
            End If
        End If
    End Sub

    <System.Security.Permissions.EnvironmentPermissionAttribute(System.Security.Permissions.SecurityAction.Demand, Unrestricted:=True)>
    Public Sub ReactivateTimerElapsed()
        ee.Clear()
        ex = False 'Always set False first b4 calling SetMode()
        If modeBeforeReactivate = VSMode.AlwaysOFF Then
            SetMode(VSMode.AlwaysON)
        ElseIf modeBeforeReactivate = VSMode.SmartOFF Then
            Dim processes() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcesses
            If Utilities.BrowserProcessIsRunning(processes) Then
                SetMode(VSMode.SmartON)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cancels any pending reminder, then re-arms it only when notify-off is enabled, Training was
    ''' not entered by the idle timer, and the mode is DisableProtection or Training. Example: 15
    ''' minutes gives 15*60*1000 = 900000 ms.
    ''' </summary>
    Public Sub HandleNotifyOFFOption()
        'The method where notify off is handled
        If notifyOffTimer.Enabled = True Then : notifyOffTimer.Enabled = False : End If
        If notifyOffEnabled And Not trainingOnIdle Then
            Dim state As VSMode
            state = GetMode()
            If state = VSMode.DisableProtection Or state = VSMode.Training Then
                notifyOffTimer.Interval = notifyOffMinutes * 60 * 1000
                notifyOffTimer.Enabled = True
            Else
                notifyOffTimer.Enabled = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' The timer is stopped while the question is shown, and TopMost keeps the form in front. Yes
    ''' turns protection on: AlwaysON when dm is 4 or 5, otherwise SmartON. No re-enables the timer,
    ''' so the question repeats after another full interval.
    ''' </summary>
    Private Sub NotifyOffTimer_Elapsed(ByVal m As Object, ByVal o As System.Timers.ElapsedEventArgs)
        If notifyOffEnabled Then
            notifyOffTimer.Enabled = False
            TopMost = True
            If MessageBox.Show(gs.xe, gs.when_pc_is_unsecure, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                If dm = 4 Or dm = 5 Then
                    SetMode(VSMode.AlwaysON)
                Else
                    SetMode(VSMode.SmartON)
                End If
            Else
                notifyOffTimer.Enabled = True
            End If
        End If
    End Sub

End Class
