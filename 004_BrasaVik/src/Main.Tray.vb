Partial Public Class Main
    Inherits Form

    Private qo As HowItWorks


    Private qz As Image
    Private ra As Icon
    Private rb As Color
    Private re As Boolean
    Private rf As Integer
    'AutoActivate Trackers
    Private rg As VSMode
    Private rh As Boolean
    Private rm As VSMode
    'NotifyOFF Tracker

    Private Sub FormClosing1(m As Object, o As System.ComponentModel.CancelEventArgs) Handles Me.FormClosing
        gb = True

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
        If Me.Opacity > 0 Then
            msVSStatus.Text = gs.ut
        Else
            msVSStatus.Text = gs.uu
        End If
    End Sub

    Private Sub ShowHowItWorks()
        qo = New HowItWorks
        qo._Main = Me
        qo.Show()
    End Sub

    Public Sub OpenMiniPrompt(miniPromptMessage As String, processItem As ProcessItem, VirusTotalEngineCount As Integer, showVirusTotalPanel As Boolean)
        MiniPromptForm = New MiniPrompt(miniPromptMessage, processItem, VirusTotalEngineCount, showVirusTotalPanel)
        MiniPromptForm._Main = Me
        MiniPromptForm.Show()
    End Sub

    Public Sub CloseMiniPrompt()
        MiniPromptForm.Close()
    End Sub

    Public Sub OpenSettings()
        gb = True
        If dq = "" Then
            Using p1 As New Settings
                p1._Main = Me
                p1.ShowDialog()
            End Using
        Else
            OpenPassword(gs.nq)
        End If

        gb = False
    End Sub

    Public Sub OpenUserPrompt(newProcess As ProcessItem, ByRef allows As Boolean, dropped As Boolean)
        gb = True
        If fr Then
            ShowProgressBar()
        End If
        If GetMode() = VSMode.SmartOFF = False And GetMode() = VSMode.AlwaysOFF = False And BlinkTimer.Enabled = False And dropped = False Then
            StartBlinkTimer()
        End If
        Using wProceedForm As New UserPrompt(newProcess, allows, dropped)
            dropped = False
            wProceedForm._Main = Me
            wProceedForm.ShowDialog()
            allows = wProceedForm.allows
        End Using
        StopBlinkTimer()
        gb = False
    End Sub

    Public Sub AutoPositionShield()
        bgShow2.Checked = False
        fy = False

        Dim screenHeight, screenWidth As Integer
        Dim p1 As New Point(0, 0)
        Dim w As Rectangle = Screen.GetWorkingArea(p1)

        screenHeight = w.Height - Me.Height
        screenWidth = w.Width - Me.Width - 18

        dx = screenHeight
        dw = screenWidth
        Me.Location = New Point(dw, dx)
    End Sub

    Public Sub ManualPostionShield()
        Dim screenHeight, screenWidth As Integer
        Dim p1 As New Point(0, 0)
        Dim w As Rectangle = Screen.GetWorkingArea(p1)

        screenHeight = w.Height - Me.Height
        screenWidth = w.Width - Me.Width
        If dx < 0 Or dx > screenHeight Or dw < 0 Or dw > screenWidth Then
            dx = screenHeight
            dw = screenWidth
        End If
        Me.Location = New Point(dw, dx)
    End Sub

    Private Sub AddRegisteredProgramToProcessList()
        Dim registry1 As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(gs.uv, False)
        Dim oValue As Object
        Dim fileSHA256 As String
        oValue = registry1.GetValue(gs.uw)
        If oValue Is Nothing = False Then
            fileSHA256 = BrasaVikService.GetSHA256(CStr(oValue))
            If String.IsNullOrEmpty(CStr(oValue)) = False Then
                Dim pathParts As String() = oValue.Split(New Char() {"\"c})
                Dim dll As String = pathParts(pathParts.Length - 1)
                Dim pid As Integer = 0
                Dim w1 As New ProcessItem(pid, dll.ToLower, oValue.ToString.ToLower, fileSHA256, Nothing)
                j.ce(w1)
            End If
        End If
    End Sub

    <System.Security.Permissions.EnvironmentPermissionAttribute(System.Security.Permissions.SecurityAction.Demand, Unrestricted:=True)>
    Public Sub InitializePIDTracker()
        ix.Clear()
        Dim processes() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcesses
        For n1 As Integer = 0 To processes.Length - 1
            Dim w1 As System.Diagnostics.Process = processes(n1)
            ix.Add(CStr(w1.Id))
        Next
    End Sub

    <System.Security.Permissions.EnvironmentPermissionAttribute(System.Security.Permissions.SecurityAction.Demand, Unrestricted:=True)>
    Public Sub InitializeRundll32Tracker()
        iy.Clear()
        Dim processes() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessesByName(gs.vd)
        For n1 As Integer = 0 To processes.Length - 1
            Dim w1 As System.Diagnostics.Process = processes(n1)
            iy.Add(CStr(w1.Id))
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
                If check1.Length <= 5 And check1.Contains(qw) = False Then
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

    Private Sub StartBlinkTimer()
        If BrasaVikIsFlashing = False Then
            qz = bgBrasaVik3.Image
            ra = TrayNotifyIcon.Icon
            rb = StatusPanel.BackColor
            BlinkTimer.Tag = eu
            re = True
            BrasaVikIsFlashing = True
            BlinkTimer.Enabled = True
        End If
    End Sub

    Public Sub StopBlinkTimer()
        If BlinkTimer.Enabled = False Then
            Return
        End If
        BrasaVikIsFlashing = False
        BlinkTimer.Enabled = False
        UpdateUIForModeChange(GetMode)
    End Sub

    Private Sub BlinkTimer_Tick(sender As Object, e As EventArgs)
        rf = CInt(BlinkTimer.Tag)
        If re Then
            bgBrasaVik3.Image = am.ts
            TrayNotifyIcon.Icon = am.tt
            StatusPanel.BackColor = System.Drawing.ColorTranslator.FromHtml(gs.nn)
        Else
            bgBrasaVik3.Image = qz
            TrayNotifyIcon.Icon = ra
            StatusPanel.BackColor = rb
            rf -= 1
            BlinkTimer.Tag = rf
            If rf = 0 Then
                StopBlinkTimer()
            End If
        End If
        re = Not re
    End Sub

    Private Sub AutoActivateTimer_Tick(sender As Object, e As EventArgs)
        If fc = False Then
            Return
        End If
        Dim modeState As VSMode

        If rh Then
            If Utilities.GetIdleSeconds < fd Then
                rh = False
                SetMode(rg)
            End If
        Else
            modeState = GetMode()
            If modeState = VSMode.AlwaysON Or modeState = VSMode.AlwaysOFF Or modeState = VSMode.SmartOFF Or modeState = VSMode.SmartON Then
                If Utilities.GetIdleSeconds > fd Then
                    rg = modeState
                    rh = True
                    SetMode(VSMode.Training)
                End If
            End If
        End If

    End Sub

    Public Sub HandleAutoReactivateOption()
        'AutoReactivate Option Handling
        If reactivateTimer.Enabled = True Then : reactivateTimer.Enabled = False : End If
        If fa Then
            Dim state As VSMode
            state = GetMode()
            If state = VSMode.AlwaysOFF Or state = VSMode.SmartOFF Then
                rm = state 'Store current mode state before timer restores protection
                reactivateTimer.Interval = fb * 1000 '1000ms/sec
                reactivateTimer.Enabled = True
                ey = False
            End If
        End If
    End Sub

    <System.Security.Permissions.EnvironmentPermissionAttribute(System.Security.Permissions.SecurityAction.Demand, Unrestricted:=True)>
    Public Sub ReactivateTimerElapsed()
        ee.Clear()
        ex = False 'Always set False first b4 calling SetMode()
        If rm = VSMode.AlwaysOFF Then
            SetMode(VSMode.AlwaysON)
        ElseIf rm = VSMode.SmartOFF Then
            Dim processes() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcesses
            If Utilities.BrowserProcessIsRunning(processes) Then
                SetMode(VSMode.SmartON)
            End If
        End If
    End Sub

    Public Sub HandleNotifyOFFOption()
        'The method where notify off is handled
        If rn.Enabled = True Then : rn.Enabled = False : End If
        If fe And Not rh Then
            Dim state As VSMode
            state = GetMode()
            If state = VSMode.DisableProtection Or state = VSMode.Training Then
                rn.Interval = ff * 60 * 1000
                rn.Enabled = True
            Else
                rn.Enabled = False
            End If
        End If
    End Sub

    Private Sub NotifyOffTimer_Elapsed(ByVal m As Object, ByVal o As System.Timers.ElapsedEventArgs)
        If fe Then
            rn.Enabled = False
            TopMost = True
            If MessageBox.Show(gs.xe, gs.when_pc_is_unsecure, MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                If dm = 4 Or dm = 5 Then
                    SetMode(VSMode.AlwaysON)
                Else
                    SetMode(VSMode.SmartON)
                End If
            Else
                rn.Enabled = True
            End If
        End If
    End Sub

End Class
