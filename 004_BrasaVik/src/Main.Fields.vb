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

    Friend WithEvents pi As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pj As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pk As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents pl As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pm As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pn As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents po As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents pp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pq As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pr As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ps As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pt As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pu As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pv As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents pw As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents px As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents py As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents pz As System.Windows.Forms.Label
    Friend WithEvents qa As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents qb As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents qc As System.Windows.Forms.PictureBox
    Friend WithEvents qd As System.Windows.Forms.Timer
    Friend WithEvents qe As System.ComponentModel.BackgroundWorker
    Friend WithEvents qf As System.ComponentModel.BackgroundWorker
    Friend WithEvents qg As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents qh As System.Windows.Forms.PictureBox
    Friend WithEvents qi As System.Windows.Forms.Timer
    Friend WithEvents qj As System.Windows.Forms.NotifyIcon
    Friend WithEvents qk As System.Windows.Forms.ToolStripMenuItem

    Public BrasaVikService As New BrasaVikClient()
    Dim qn As Thread = New Thread(AddressOf MonitorProcess)
    Dim qp As Utilities = New Utilities
    Dim qq As IOFiles = New IOFiles
    Dim qr As String = Path.lb
    Dim qs As New UserLogStorage(qr)

    ''' <summary>
    ''' The user log (the settings window reads and clears it).
    ''' </summary>
    Friend ReadOnly Property UserLogs As UserLogStorage
        Get
            Return qs
        End Get
    End Property

    Dim qt As String = Path.lc
    Public snapshotStorage As New SnapShotStorage(qt)
    Dim qu As String = Path.ld
    Public commandlineStorage As New CommandLineStorage(qu)
    Dim qv As String = Path.le
    Public quarantineStorage As New QuarantineStorage(qv)
    Dim qw As String = au.aja("", 1)
    Public ignoreUpdateNotify As Boolean = True
    Public BrasaVikIsFlashing As Boolean = False
    Dim rj As Boolean = False
    Dim rk As Boolean = False
    Dim rl As Boolean = False
    Public reactivateTimer As New System.Timers.Timer
    Dim rn As New System.Timers.Timer
    Public RecentBlockedProcesses As New List(Of ProcessItem)
    Dim ro As Boolean = False
    Dim rp As Integer = 537

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Console.WriteLine(au.aja("", 8))

    End Sub

End Class
