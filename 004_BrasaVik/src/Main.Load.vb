Imports System.IO
Imports System.Threading
Imports System.ServiceProcess


Partial Public Class Main
    Inherits Form


    Private AppNotifyFileData As String
    Private ShieldSnapShot As String
    Private ShieldCommandLineLogFile As String
    Private ShieldQuarantineData As String
    Private ShieldModeName As String
    Private refreshTimer As System.Timers.Timer

    Private Sub Form_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'set program priority
        Process.GetCurrentProcess.PriorityClass = ProcessPriorityClass.RealTime

        'Set the form icon
        Icon = My.Resources.ShieldIcon

        'Enables our form to receive draggable content loaded on the form from the user.
        AllowDrop = True

        'Checks if service is running
        Try

            Using sc As ServiceController = New ServiceController("")

                sc.Refresh()

                'Wait for the service to reach the running state if it is not running yet
                If (sc.Status <> ServiceControllerStatus.Running) Then
                    Dim ts As TimeSpan = New TimeSpan(0, 0, 1, 0, 0)
                    sc.WaitForStatus(ServiceControllerStatus.Running, ts)
                End If

            End Using
        Catch ex As Exception
            MessageBox.Show("Call Stack error: " & ex.Message & " " & ex.StackTrace)
            DeveloperLog.LogError("Failed to start Service" & ex.Message & " " & ex.StackTrace)
            Environment.Exit(-1)

        End Try

        'This check ensures that the BrasaVikService is installed and that it is fully operational before Use.
        If (Not BrasaVikService.IsCPNInstalled()) Then
            If Not BrasaVikService.InstallCPN() Then
                MessageBox.Show("Failed to initialize Shield's background service. Please restart your computer to fix this issue.")
                DeveloperLog.LogError("Failed to initialize Shield's background service. Please restart your computer to fix this issue.")
                Environment.Exit(-1)
            End If
            If Not BrasaVikService.IsCPNInstalled() Then
                MessageBox.Show("Failed to initialize Shield's background service. Please restart your computer to fix this issue.")
                DeveloperLog.LogError("Failed to initialize Shield's background service. Please restart your computer to fix this issue.")
                Environment.Exit(-1)
            End If
        End If

        LoadGlobalSettings()

        If MODE_DEV_LOCKED Then
            Utilities.GetOSVersion()
        End If

        If File.Exists(AppNotifyFileData) = False Then
            If Storage.InitializeUserLogFileSchema(AppNotifyFileData) = False Then
                DeveloperLog.LogInfo("Unable to initialize user application file schema")
            End If
        End If

        If File.Exists(ShieldSnapShot) = False Then
            If Storage.InitializeSnapShotFileSchema(ShieldSnapShot) = False Then
                DeveloperLog.LogInfo("Unable to initialize Shield snapshot file. Unclassified Folders will not be populated")
            End If
        End If

        If File.Exists(ShieldCommandLineLogFile) = False Then
            If Storage.InitializeCommandLineFileSchema(ShieldCommandLineLogFile) = False Then
                DeveloperLog.LogInfo("Unable to initialize user application file schema")
            End If
        End If

        If File.Exists(ShieldQuarantineData) = False Then
            If Storage.InitializeQuarantineFileSchema(ShieldQuarantineData) = False Then
                DeveloperLog.LogInfo("Unable to initialize the quarantine storage file schema")
            End If
        End If

        'Set Shield Mode based off Settings
        Protection.SetMode(CType([Enum].Parse(GetType(VSMode), VSSettings.StringItem("")), VSMode))

        'Check VS Network Connectivity
        Protection.CheckInternetConnectivity()

        'initialize the background services that controls the application
        Protection.InitializeChromeTracker()

        'initialize 
        InitTimerLazy()
        InitTimer()

        'Reactivate Shield once in a while in case the user mistakenly drop it.
        AddHandler reactivateTimer.Elapsed, AddressOf ReactivateShield

        AddHandler refreshTimer.Elapsed, AddressOf RefreshTimer_Elapsed

        'Make sure shield obeys its last state after a shutdown
        AddHandler Microsoft.Win32.SystemEvents.SessionEnding, AddressOf Main_SessionEnding

        Try
            If MODE_DEV_LOCKED Then

                'auto set run as administrator
                VSSettings.StringItem("") = Environment.MachineName

                VSSettings.StringItem("") = HardwareFingerPrint.Value()

                DEV_LOCK_VALUE = VSSettings.StringItem("")

                RUN_AS_ADMIN_VALUE = VSSettings.StringItem("")

                'Disable the mini-prompt in Development mode
                If MODE_DEV < "" Then
                    MINI_PROMPT_ENABLED = False
                End If

                'Set customize prompt to false by default
                OpenMiniPrompt("false", Nothing, 0, False)

                'For App Directory
                BrasaVikService.TakeSnapshot()

            End If

            If Not MODE_DEV_LOCKED Then

                'use the default mode preference after shield is restarted
                SetMode(CType(MODE_PREF, VSMode))

            End If


            DeveloperLog.LogInfo("Shield is currently running in " & ShieldModeName & " mode")

            'examine the user defined position or attach the GUI shield to its default position
            If (USER_IS_ALLOWED_CHROOT) Then

                'Attach button to center of parent form automatically
                AutoPositionShield()

            Else
                'Default shield position
                ManualPostionShield()
            End If

            'initialize the application process tracker
            InitializePIDTracker()
            InitializePowerMonitoring()

            'Initialize the advance process trackers
            If MODE_DEV <= "" Then

                InitializeRundll32Tracker()
            End If

            LockDownTimer.Start()

            'never instantly authorize users to file another application
            READY_FOR_APP = False

            'Determine the display scaling
            Dim dpiX, dpiY As Single
            Dim g As System.Drawing.Graphics = Me.CreateGraphics()
            Try
                dpiX = g.DpiX
                dpiY = g.DpiY
                DPI_SCALE = dpiX / 96.0F
                Console.WriteLine(dpiX / 96.0F)
            Finally
                g.Dispose()
            End Try

            WatchStartMenuFolders()

        Catch ex As Exception
            DeveloperLog.LogError("Unable to initialize Shield GUI" & ex.Message & " " & ex.StackTrace)

        End Try
    End Sub


End Class
