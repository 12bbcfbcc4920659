Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ' The versions of this form name the same controls differently; each name below is set to the one object.
    Friend TrayIcon, TrayNotifyIcon As System.Windows.Forms.NotifyIcon
    Friend ModeToolTip As System.Windows.Forms.ToolTip
    Friend BlinkTimer, LockDownTimer As System.Windows.Forms.Timer
    Friend WithEvents BackgroundWorkerAfterVSLoads, BackgroundWorkerSyncSnapshot As System.ComponentModel.BackgroundWorker
    Friend bgBrasaVik3, Mode_PictureBox, ProtectionMode_Panel As System.Windows.Forms.PictureBox
    Friend ZeroPoint_Panel, StatusPanel As System.Windows.Forms.Label
    Friend WithEvents DisableToolStripMenuItem, TrainingModeOnToolStripMenuItem, IgnorePossibleMaliciousProcessesToolStripMenuItem,
        AutomaticDetectionToolStripMenuItem, AlwaysOnToolStripMenuItem, AutoReactivateToolStripMenuItem,
        msVSStatus, msOptions, bgShow2 As System.Windows.Forms.ToolStripMenuItem
    Friend msSwitchDisableProtection, msSwitchTraining, msSwitchOff, msSwitchRunSmart, msSwitchOn,
        msSwitchAutoActivate As System.Windows.Forms.ToolStripMenuItem
    Friend bgHide1, bgShow1, bgShow3 As System.Windows.Forms.ToolStripSeparator

    ' Controls of the 2.0 start-up (Main.Shown)
    Friend VS_StatusLB, VS_LicensedTo, TrialDaysLB As System.Windows.Forms.Label
    Friend VS_ShieldPB, WelcomeCorner As System.Windows.Forms.PictureBox
    Friend WSPN, SSPN, ASPN, AutoLearnPN, SCHEDPN, SLDPN As System.Windows.Forms.Panel
    Friend UpgradeBTN As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.TrayContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.pi = New System.Windows.Forms.ToolStripMenuItem()
        Me.pj = New System.Windows.Forms.ToolStripMenuItem()
        Me.pk = New System.Windows.Forms.ToolStripSeparator()
        Me.pl = New System.Windows.Forms.ToolStripMenuItem()
        Me.pm = New System.Windows.Forms.ToolStripMenuItem()
        Me.pn = New System.Windows.Forms.ToolStripMenuItem()
        Me.po = New System.Windows.Forms.ToolStripSeparator()
        Me.pp = New System.Windows.Forms.ToolStripMenuItem()
        Me.pq = New System.Windows.Forms.ToolStripMenuItem()
        Me.pr = New System.Windows.Forms.ToolStripMenuItem()
        Me.ps = New System.Windows.Forms.ToolStripMenuItem()
        Me.pt = New System.Windows.Forms.ToolStripMenuItem()
        Me.pu = New System.Windows.Forms.ToolStripMenuItem()
        Me.pv = New System.Windows.Forms.ToolStripSeparator()
        Me.pz = New System.Windows.Forms.Label()
        Me.qc = New System.Windows.Forms.PictureBox()
        Me.qd = New System.Windows.Forms.Timer(Me.components)
        Me.qe = New System.ComponentModel.BackgroundWorker()
        Me.qf = New System.ComponentModel.BackgroundWorker()
        Me.qh = New System.Windows.Forms.PictureBox()
        Me.qi = New System.Windows.Forms.Timer(Me.components)
        Me.qj = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.VS_StatusLB = New System.Windows.Forms.Label()
        Me.VS_LicensedTo = New System.Windows.Forms.Label()
        Me.TrialDaysLB = New System.Windows.Forms.Label()
        Me.VS_ShieldPB = New System.Windows.Forms.PictureBox()
        Me.WelcomeCorner = New System.Windows.Forms.PictureBox()
        Me.WSPN = New System.Windows.Forms.Panel()
        Me.SSPN = New System.Windows.Forms.Panel()
        Me.ASPN = New System.Windows.Forms.Panel()
        Me.AutoLearnPN = New System.Windows.Forms.Panel()
        Me.SCHEDPN = New System.Windows.Forms.Panel()
        Me.SLDPN = New System.Windows.Forms.Panel()
        Me.UpgradeBTN = New System.Windows.Forms.Button()
        Me.TrayContextMenu.SuspendLayout()
        CType(Me.qc, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.qh, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TrayContextMenu
        '
        Me.TrayContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.pi, Me.pj, Me.pk, Me.pl, Me.pm, Me.pn, Me.po, Me.pp, Me.pq, Me.pr, Me.ps, Me.pt, Me.pu, Me.pv})
        AddHandler Me.TrayContextMenu.Opening, AddressOf FormClosing1
        AddHandler Me.TrayContextMenu.Closed, Sub() gb = False
        Me.pi.Text = ""
        Me.msVSStatus = Me.pi
        Me.pj.Text = "Options"
        Me.msOptions = Me.pj
        Me.bgHide1 = Me.pk
        Me.pl.Text = "Always On"
        Me.AlwaysOnToolStripMenuItem = Me.pl
        Me.msSwitchOn = Me.pl
        Me.pm.Text = "Ignore Possible Malicious Processes"
        Me.IgnorePossibleMaliciousProcessesToolStripMenuItem = Me.pm
        Me.msSwitchOff = Me.pm
        Me.pn.Text = "Automatic Detection"
        Me.AutomaticDetectionToolStripMenuItem = Me.pn
        Me.msSwitchRunSmart = Me.pn
        Me.bgShow1 = Me.po
        Me.pp.Text = "Training Mode On"
        Me.TrainingModeOnToolStripMenuItem = Me.pp
        Me.msSwitchTraining = Me.pp
        Me.pq.Text = "Disable"
        Me.DisableToolStripMenuItem = Me.pq
        Me.msSwitchDisableProtection = Me.pq
        Me.pr.Text = "Auto Reactivate"
        Me.AutoReactivateToolStripMenuItem = Me.pr
        Me.msSwitchAutoActivate = Me.pr
        Me.ps.Text = "Auto Position"
        Me.bgShow2 = Me.ps
        Me.pt.Text = "How It Works"
        Me.pu.Text = "Check For Update"
        Me.bgShow3 = Me.pv
        '
        'qc: the mode picture
        '
        Me.qc.Location = New System.Drawing.Point(0, 0)
        Me.qc.Size = New System.Drawing.Size(100, 92)
        Me.qc.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.qc.TabStop = False
        AddHandler Me.qc.Click, AddressOf Autoactivate
        Me.Mode_PictureBox = Me.qc
        Me.bgBrasaVik3 = Me.qc
        '
        'qh: the progress picture
        '
        Me.qh.Location = New System.Drawing.Point(0, 0)
        Me.qh.Size = New System.Drawing.Size(100, 92)
        Me.qh.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.qh.TabStop = False
        Me.qh.Visible = False
        Me.ProtectionMode_Panel = Me.qh
        '
        'pz: the zero point (status) bar
        '
        Me.pz.Location = New System.Drawing.Point(0, 92)
        Me.pz.Size = New System.Drawing.Size(100, 8)
        Me.ZeroPoint_Panel = Me.pz
        Me.StatusPanel = Me.pz
        '
        'Timers and background workers
        '
        Me.qd.Interval = 500
        Me.BlinkTimer = Me.qd
        Me.qi.Interval = 1000
        Me.LockDownTimer = Me.qi
        Me.qe.WorkerSupportsCancellation = True
        Me.BackgroundWorkerAfterVSLoads = Me.qe
        AddHandler Me.BackgroundWorkerAfterVSLoads.DoWork, AddressOf VS_BGW_DoWork
        Me.qf.WorkerSupportsCancellation = True
        Me.BackgroundWorkerSyncSnapshot = Me.qf
        Me.ModeToolTip = Me.ToolTip1
        Me.ThreadBackground = Me.qn
        MainModule.Default.RunningMain = Me
        Me.Utils = Me.qp
        '
        'qj: the tray icon
        '
        Me.qj.ContextMenuStrip = Me.TrayContextMenu
        Me.qj.Icon = Global.BrasaVik.My.Resources.Resources.ZeroPointIdle
        Me.qj.Text = Global.BrasaVik.My.Resources.Resources.FormText
        Me.qj.Visible = True
        Me.TrayIcon = Me.qj
        Me.TrayNotifyIcon = Me.qj
        '
        'Controls of the 2.0 start-up
        '
        For Each c As System.Windows.Forms.Control In New System.Windows.Forms.Control() {Me.VS_StatusLB, Me.VS_LicensedTo, Me.TrialDaysLB, Me.VS_ShieldPB, Me.WelcomeCorner, Me.WSPN, Me.SSPN, Me.ASPN, Me.AutoLearnPN, Me.SCHEDPN, Me.SLDPN, Me.UpgradeBTN}
            c.Visible = False
            Me.Controls.Add(c)
        Next
        '
        'Main
        '
        Me.ClientSize = New System.Drawing.Size(100, 100)
        Me.Controls.Add(Me.qh)
        Me.Controls.Add(Me.qc)
        Me.Controls.Add(Me.pz)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = Global.BrasaVik.My.Resources.Resources.FormText
        Me.TopMost = True
        Me.TrayContextMenu.ResumeLayout(False)
        CType(Me.qc, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.qh, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
