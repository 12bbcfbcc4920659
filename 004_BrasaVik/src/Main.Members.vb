Imports System.IO

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ' State of the tray menu, the shield and the timers (Main.Tray)
    Friend eh, eo, fr, fy, ey, ex, trainingOnIdleEnabled, notifyOffEnabled As Boolean
    Friend shieldTop, shieldLeft, dm, blinkCount, notifyOffMinutes As Integer
    Friend reactivateSeconds As Integer = 60
    Friend idleSecondsBeforeTraining As Long

    ' The password that locks the settings (the settings window sets it)
    Private ReadOnly Property settingsPassword As String
        Get
            Return SharedLogic.AdministrationLockSettingsPassword
        End Get
    End Property

    Private ee As New List(Of String)
    Friend startupProcessIds, rundll32ProcessIds As New List(Of String)

    ''' <summary>
    ''' Files of the user log, snapshot, command-line and quarantine storages, in the program's folder
    ''' (hidden names: each file is named by its member).
    ''' </summary>
    Friend NotInheritable Class Path
        Friend Shared ReadOnly lb As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "lb")
        Friend Shared ReadOnly lc As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "lc")
        Friend Shared ReadOnly ld As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ld")
        Friend Shared ReadOnly le As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "le")

        Friend Shared Function GetInvalidPathChars() As Char()
            Return IO.Path.GetInvalidPathChars()
        End Function

        Friend Shared Function GetPathRoot(path As String) As String
            Return IO.Path.GetPathRoot(path)
        End Function
    End Class

    Private Sub LoadGlobalSettings()
        AppNotifyFileData = userlogPath
        ShieldSnapShot = snapshotStoragePath
        ShieldCommandLineLogFile = commandlineStoragePath
        ShieldQuarantineData = quarantineStoragePath

        Globals.StartTime = VSSettings.DateTimeItem("StartTime")
        Globals.FirstRun = (Globals.StartTime = DateTime.MinValue)
        Globals.FirstRunQuery = VSSettings.BooleanItem("FirstRunQuery")
        Globals.POCRunOnce = VSSettings.BooleanItem("POC_RunOnce")
        Globals.MachineName = VSSettings.StringItem("MachineName")
        Globals.HardwareID = VSSettings.StringItem("HardwarePrintScan")
        Setting.LocalExpiryDate = VSSettings.DateTimeItem(SETTING_LOCAL_EXPIRY_DATE)
        GlobalVariables.ShowSlideShowOnTheStartUp = VSSettings.BooleanItem("ShowSlideShowOnTheStartUp")

        ' A first start has no mode stored yet (Form_Load reads it next): the preferred mode
        If VSSettings.StringItem("") Is Nothing Then VSSettings.StringItem("") = CType(MODE_PREF, VSMode).ToString()
    End Sub

    ' The timers of the form: the refresh and protection-off reminder timers, and the blink and training-on-idle timers
    Public Sub InitTimerLazy()
        refreshTimer = New System.Timers.Timer(60000)
        refreshTimer.SynchronizingObject = Me
        refreshTimer.Start()
        reactivateTimer.SynchronizingObject = Me
        notifyOffTimer.SynchronizingObject = Me
        AddHandler notifyOffTimer.Elapsed, AddressOf NotifyOffTimer_Elapsed
    End Sub

    Public Sub InitTimer()
        AddHandler BlinkTimer.Tick, AddressOf BlinkTimer_Tick
        AddHandler LockDownTimer.Tick, AddressOf AutoActivateTimer_Tick
    End Sub

    ' Keeps the mode picture, tray icon and menu in step with the mode
    Private Sub RefreshTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        UpdateUIForModeChange(GetMode())
    End Sub

    ' The service takes the snapshot of the programs anew
    Private Sub RefreshSnapShot()
        BrasaVikService.TakeSnapshot()
    End Sub

    ' Drops the blocked processes whose files are gone
    Private Sub RunCleaner()
        SyncLock RecentBlockedProcesses
            RecentBlockedProcesses.RemoveAll(Function(p) Not File.Exists(p.ProcessPath))
        End SyncLock
    End Sub

    ''' <summary>
    ''' Asks for the settings password; the settings open once it is accepted.
    ''' </summary>
    Public Sub OpenPassword(message As String)
        Using p1 As New Password(message, settingsPassword)
            p1.ShowDialog()
        End Using
        If GlobalVars.PasswordAccepted Then
            Using p2 As New Settings
                p2._Main = Me
                p2.ShowDialog()
            End Using
        End If
    End Sub

    ' Tray menu
    Private Sub ModeMenuItem_Click(sender As Object, e As EventArgs) Handles DisableToolStripMenuItem.Click, TrainingModeOnToolStripMenuItem.Click,
            IgnorePossibleMaliciousProcessesToolStripMenuItem.Click, AutomaticDetectionToolStripMenuItem.Click, AlwaysOnToolStripMenuItem.Click
        'If trial has expired then the mode stays Expired
        If GetMode() = VSMode.Expired Then Exit Sub
        If sender Is DisableToolStripMenuItem Then
            SetMode(VSMode.DisableProtection)
        ElseIf sender Is TrainingModeOnToolStripMenuItem Then
            SetMode(VSMode.Training)
        ElseIf sender Is IgnorePossibleMaliciousProcessesToolStripMenuItem Then
            SetMode(VSMode.ScanAllow)
        ElseIf sender Is AutomaticDetectionToolStripMenuItem Then
            SetMode(VSMode.SmartON)
        Else
            SetMode(VSMode.AlwaysON)
        End If
    End Sub

    Private Sub AutoReactivateToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AutoReactivateToolStripMenuItem.Click
        auto_enable_vs = Not auto_enable_vs
        HandleAutoReactivateOption()
        UpdateMenuItem(GetMode())
    End Sub

    Private Sub msOptions_Click(sender As Object, e As EventArgs) Handles msOptions.Click
        OpenSettings()
    End Sub

    Private Sub bgShow2_Click(sender As Object, e As EventArgs) Handles bgShow2.Click
        AutoPositionShield()
    End Sub

    Private Sub HowItWorks_Click(sender As Object, e As EventArgs) Handles HowItWorksToolStripMenuItem.Click
        ShowHowItWorks()
    End Sub

    Private Sub UpdateCheck_Click(sender As Object, e As EventArgs) Handles CheckForUpdateToolStripMenuItem.Click
        UpdateCheck()
    End Sub
End Class
