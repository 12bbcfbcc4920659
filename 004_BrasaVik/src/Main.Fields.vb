' Declares the shared state of the main form: its tray menu items, timers, background workers and
' tray icon, plus the helper and storage objects the rest of the form uses. Each storage object is
' built from a path read from Path while fields are initialized, so all of them exist before the
' constructor body runs. The constructor then builds the designer controls and writes one line to
' the console.
Imports System.Management
Imports System.IO
Imports System.Threading
Imports System.ComponentModel
Imports System.Security.Permissions
Imports System.Net.Sockets
Imports System.Security.AccessControl
Imports BrasaVik.VoodooTalk
Imports System.Net.Mail

Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' WithEvents lets handlers elsewhere in the partial class attach through Handles clauses;
    ''' these fields stay Nothing until InitializeComponent assigns them.
    ''' </summary>
    Friend WithEvents msVSStatus As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents msOptions As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bgHide1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents AlwaysOnToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents IgnorePossibleMaliciousProcessesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AutomaticDetectionToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bgShow1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents TrainingModeOnToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DisableToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AutoReactivateToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bgShow2 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HowItWorksToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CheckForUpdateToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents bgShow3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents pw As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents px As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents py As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ZeroPoint_Panel As System.Windows.Forms.Label
    Friend WithEvents qa As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents qb As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents Mode_PictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents BlinkTimer As System.Windows.Forms.Timer
    Friend WithEvents BackgroundWorkerAfterVSLoads As System.ComponentModel.BackgroundWorker
    Friend WithEvents BackgroundWorkerSyncSnapshot As System.ComponentModel.BackgroundWorker
    Friend WithEvents qg As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ProtectionMode_Panel As System.Windows.Forms.PictureBox
    Friend WithEvents LockDownTimer As System.Windows.Forms.Timer
    Friend WithEvents TrayIcon As System.Windows.Forms.NotifyIcon
    Friend WithEvents qk As System.Windows.Forms.ToolStripMenuItem

    Public BrasaVikService As New BrasaVikClient()
    ''' <summary>
    ''' Constructing the Thread only binds it to MonitorProcess; nothing runs until Start is called
    ''' on it.
    ''' </summary>
    Dim ThreadBackground As Thread = New Thread(AddressOf MonitorProcess)
    Dim Utils As Utilities = New Utilities
    Dim qq As IOFiles = New IOFiles
    Dim userlogPath As String = Path.lb
    ''' <summary>
    ''' Field initializers run in declaration order, so userlogPath must stay above this line or the
    ''' storage would receive Nothing; the same holds for each path and storage pair below.
    ''' </summary>
    Dim userlogStorage As New UserLogStorage(userlogPath)

    ''' <summary>
    ''' The user log (the settings window reads and clears it).
    ''' </summary>
    Friend ReadOnly Property UserLogs As UserLogStorage
        Get
            Return userlogStorage
        End Get
    End Property

    Dim snapshotStoragePath As String = Path.lc
    Public snapshotStorage As New SnapShotStorage(snapshotStoragePath)
    Dim commandlineStoragePath As String = Path.ld
    Public commandlineStorage As New CommandLineStorage(commandlineStoragePath)
    Dim quarantineStoragePath As String = Path.le
    Public quarantineStorage As New QuarantineStorage(quarantineStoragePath)
    Dim currentVersion As String = au.aja("", 1)
    Public ignoreUpdateNotify As Boolean = True
    Public BrasaVikIsFlashing As Boolean = False
    Dim rj As Boolean = False
    Dim rk As Boolean = False
    Dim rl As Boolean = False
    ''' <summary>
    ''' Unlike the form timers above, a System.Timers.Timer raises Elapsed on a thread-pool thread
    ''' unless SynchronizingObject is set, so handlers that touch controls must marshal back to the
    ''' UI thread.
    ''' </summary>
    Public reactivateTimer As New System.Timers.Timer
    Dim notifyOffTimer As New System.Timers.Timer
    Public RecentBlockedProcesses As New List(Of ProcessItem)
    Dim ro As Boolean = False
    ''' <summary>
    ''' 537 is 0x0219, the Windows message number for device-change notifications.
    ''' </summary>
    Dim WM_DEVICECHANGE As Integer = 537

    ''' <summary>
    ''' InitializeComponent must come first because every control field above is Nothing until it
    ''' runs.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Console.WriteLine(au.aja("", 8))

    End Sub

End Class
