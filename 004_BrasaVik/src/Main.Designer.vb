Partial Public Class Main
    Inherits System.Windows.Forms.Form

    ' The versions of this form name some controls twice; each second name below is set to the one object.
    Friend TrayNotifyIcon As System.Windows.Forms.NotifyIcon
    Friend ModeToolTip As System.Windows.Forms.ToolTip
    Friend bgBrasaVik3 As System.Windows.Forms.PictureBox
    Friend StatusPanel As System.Windows.Forms.Label
    Friend msSwitchDisableProtection, msSwitchTraining, msSwitchOff, msSwitchRunSmart, msSwitchOn,
        msSwitchAutoActivate As System.Windows.Forms.ToolStripMenuItem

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
        Me.msVSStatus = New System.Windows.Forms.ToolStripMenuItem()
        Me.msOptions = New System.Windows.Forms.ToolStripMenuItem()
        Me.bgHide1 = New System.Windows.Forms.ToolStripSeparator()
        Me.AlwaysOnToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.IgnorePossibleMaliciousProcessesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AutomaticDetectionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.bgShow1 = New System.Windows.Forms.ToolStripSeparator()
        Me.TrainingModeOnToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.DisableToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.AutoReactivateToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.bgShow2 = New System.Windows.Forms.ToolStripMenuItem()
        Me.HowItWorksToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CheckForUpdateToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.bgShow3 = New System.Windows.Forms.ToolStripSeparator()
        Me.ZeroPoint_Panel = New System.Windows.Forms.Label()
        Me.Mode_PictureBox = New System.Windows.Forms.PictureBox()
        Me.BlinkTimer = New System.Windows.Forms.Timer(Me.components)
        Me.BackgroundWorkerAfterVSLoads = New System.ComponentModel.BackgroundWorker()
        Me.BackgroundWorkerSyncSnapshot = New System.ComponentModel.BackgroundWorker()
        Me.ProtectionMode_Panel = New System.Windows.Forms.PictureBox()
        Me.LockDownTimer = New System.Windows.Forms.Timer(Me.components)
        Me.TrayIcon = New System.Windows.Forms.NotifyIcon(Me.components)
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
        CType(Me.Mode_PictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.ProtectionMode_Panel, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'TrayContextMenu
        '
        Me.TrayContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.msVSStatus, Me.msOptions, Me.bgHide1, Me.AlwaysOnToolStripMenuItem, Me.IgnorePossibleMaliciousProcessesToolStripMenuItem, Me.AutomaticDetectionToolStripMenuItem, Me.bgShow1, Me.TrainingModeOnToolStripMenuItem, Me.DisableToolStripMenuItem, Me.AutoReactivateToolStripMenuItem, Me.bgShow2, Me.HowItWorksToolStripMenuItem, Me.CheckForUpdateToolStripMenuItem, Me.bgShow3})
        AddHandler Me.TrayContextMenu.Opening, AddressOf TrayContextMenu_Opening
        AddHandler Me.TrayContextMenu.Closed, Sub() PopupIsOpen = False
        Me.msVSStatus.Text = ""
        Me.msOptions.Text = "Options"
        Me.AlwaysOnToolStripMenuItem.Text = "Always On"
        Me.msSwitchOn = Me.AlwaysOnToolStripMenuItem
        Me.IgnorePossibleMaliciousProcessesToolStripMenuItem.Text = "Ignore Possible Malicious Processes"
        Me.msSwitchOff = Me.IgnorePossibleMaliciousProcessesToolStripMenuItem
        Me.AutomaticDetectionToolStripMenuItem.Text = "Automatic Detection"
        Me.msSwitchRunSmart = Me.AutomaticDetectionToolStripMenuItem
        Me.TrainingModeOnToolStripMenuItem.Text = "Training Mode On"
        Me.msSwitchTraining = Me.TrainingModeOnToolStripMenuItem
        Me.DisableToolStripMenuItem.Text = "Disable"
        Me.msSwitchDisableProtection = Me.DisableToolStripMenuItem
        Me.AutoReactivateToolStripMenuItem.Text = "Auto Reactivate"
        Me.msSwitchAutoActivate = Me.AutoReactivateToolStripMenuItem
        Me.bgShow2.Text = "Auto Position"
        Me.HowItWorksToolStripMenuItem.Text = "How It Works"
        Me.CheckForUpdateToolStripMenuItem.Text = "Check For Update"
        '
        'Mode_PictureBox
        '
        Me.Mode_PictureBox.Location = New System.Drawing.Point(0, 0)
        Me.Mode_PictureBox.Size = New System.Drawing.Size(100, 92)
        Me.Mode_PictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.Mode_PictureBox.TabStop = False
        AddHandler Me.Mode_PictureBox.Click, AddressOf Autoactivate
        Me.bgBrasaVik3 = Me.Mode_PictureBox
        '
        'ProtectionMode_Panel: the progress picture
        '
        Me.ProtectionMode_Panel.Location = New System.Drawing.Point(0, 0)
        Me.ProtectionMode_Panel.Size = New System.Drawing.Size(100, 92)
        Me.ProtectionMode_Panel.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.ProtectionMode_Panel.TabStop = False
        Me.ProtectionMode_Panel.Visible = False
        '
        'ZeroPoint_Panel: the status bar
        '
        Me.ZeroPoint_Panel.Location = New System.Drawing.Point(0, 92)
        Me.ZeroPoint_Panel.Size = New System.Drawing.Size(100, 8)
        Me.StatusPanel = Me.ZeroPoint_Panel
        '
        'Timers and background workers
        '
        Me.BlinkTimer.Interval = 500
        Me.LockDownTimer.Interval = 1000
        Me.BackgroundWorkerAfterVSLoads.WorkerSupportsCancellation = True
        AddHandler Me.BackgroundWorkerAfterVSLoads.DoWork, AddressOf VS_BGW_DoWork
        Me.BackgroundWorkerSyncSnapshot.WorkerSupportsCancellation = True
        Me.ModeToolTip = Me.ToolTip1
        MainModule.Default.RunningMain = Me
        '
        'TrayIcon
        '
        Me.TrayIcon.ContextMenuStrip = Me.TrayContextMenu
        Me.TrayIcon.Icon = Global.BrasaVik.My.Resources.Resources.ZeroPointIdle
        Me.TrayIcon.Text = Global.BrasaVik.My.Resources.Resources.FormText
        Me.TrayIcon.Visible = True
        Me.TrayNotifyIcon = Me.TrayIcon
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
        Me.Controls.Add(Me.ProtectionMode_Panel)
        Me.Controls.Add(Me.Mode_PictureBox)
        Me.Controls.Add(Me.ZeroPoint_Panel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = Global.BrasaVik.My.Resources.Resources.FormText
        Me.TopMost = True
        Me.TrayContextMenu.ResumeLayout(False)
        CType(Me.Mode_PictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.ProtectionMode_Panel, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

End Class
