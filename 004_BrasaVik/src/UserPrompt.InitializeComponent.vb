' Lays out a borderless 550x350 prompt window that is centred on screen and kept out of the
' taskbar. It holds two panels anchored at the origin, both hidden at start: a full-size
' background panel with titles, read-only text boxes and a row of three 184x67 slots at y 283, and
' a 366x70 notice panel. Several buttons and picture boxes share each slot, so which one shows
' depends on Visible and z-order. Buttons with DialogResult.Cancel end a modal ShowDialog with
' Cancel.
Partial Class UserPrompt
    Inherits System.Windows.Forms.Form

    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(UserPrompt))
        Me.btnBadge = New System.Windows.Forms.Button()
        Me.btnBlock2 = New System.Windows.Forms.Button()
        Me.btnBlock1 = New System.Windows.Forms.Button()
        Me.btnBlock = New System.Windows.Forms.Button()
        Me.PromptDetailsUrlAddress = New System.Windows.Forms.LinkLabel()
        Me.btnInfoAction = New System.Windows.Forms.Button()
        Me.tb_Exename_Program = New System.Windows.Forms.TextBox()
        Me.tb_Filename_Hash = New System.Windows.Forms.TextBox()
        Me.tb_FilePath = New System.Windows.Forms.TextBox()
        Me.tb_Website = New System.Windows.Forms.TextBox()
        Me.FileBadge7 = New System.Windows.Forms.Button()
        Me.FileBadge6 = New System.Windows.Forms.Button()
        Me.FileBadge5 = New System.Windows.Forms.Button()
        Me.FileBadge4 = New System.Windows.Forms.Button()
        Me.ProgramNameTitle = New System.Windows.Forms.Label()
        Me.HashCodeTitle = New System.Windows.Forms.Label()
        Me.pbMain = New System.Windows.Forms.PictureBox()
        Me.pbMain3 = New System.Windows.Forms.PictureBox()
        Me.tb_AllowBlock = New System.Windows.Forms.PictureBox()
        Me.PromptDetailsUrl = New System.Windows.Forms.LinkLabel()
        Me.pnlFilter = New System.Windows.Forms.Panel()
        Me.lMsgUrl = New System.Windows.Forms.Label()
        Me.tbPromptAction2 = New System.Windows.Forms.Button()
        Me.lMsgType = New System.Windows.Forms.Label()
        Me.lMsgState = New System.Windows.Forms.Label()
        Me.pbPromptTypeIcon = New System.Windows.Forms.PictureBox()
        Me.lPromptType = New System.Windows.Forms.Label()
        Me.lPromptInfoAction = New System.Windows.Forms.Label()
        Me.pnlPrompt = New System.Windows.Forms.Panel()
        Me.tb_AllowAlways = New System.Windows.Forms.Label()
        Me.tb_AllowHour = New System.Windows.Forms.Label()
        Me.tb_AllowToday = New System.Windows.Forms.Label()
        Me.btnX = New System.Windows.Forms.Label()
        CType(Me.pbMain, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.pbMain3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.tb_AllowBlock, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlFilter.SuspendLayout()
        CType(Me.pbPromptTypeIcon, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlPrompt.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnBadge
        '
        Me.btnBadge.BackColor = System.Drawing.Color.White
        Me.btnBadge.BackgroundImage = Global.BrasaVik.My.Resources.Resources.prompt_btn_prompt_badge
        Me.btnBadge.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.btnBadge.FlatAppearance.BorderSize = 0
        Me.btnBadge.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnBadge.Font = New System.Drawing.Font("Open Sans", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnBadge.Location = New System.Drawing.Point(183, 283)
        Me.btnBadge.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.btnBadge.Name = "btnBadge"
        Me.btnBadge.Size = New System.Drawing.Size(184, 67)
        Me.btnBadge.TabIndex = 0
        Me.btnBadge.TabStop = False
        Me.btnBadge.UseVisualStyleBackColor = False
        Me.btnBadge.Visible = False
        '
        'btnBlock2
        '
        Me.btnBlock2.BackColor = System.Drawing.Color.White
        Me.btnBlock2.BackgroundImage = Global.BrasaVik.My.Resources.Resources.prompt_btn_block_all
        Me.btnBlock2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.btnBlock2.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnBlock2.FlatAppearance.BorderSize = 0
        Me.btnBlock2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnBlock2.Font = New System.Drawing.Font("Open Sans", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnBlock2.Location = New System.Drawing.Point(0, 283)
        Me.btnBlock2.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.btnBlock2.Name = "btnBlock2"
        Me.btnBlock2.Size = New System.Drawing.Size(184, 67)
        Me.btnBlock2.TabIndex = 7
        Me.btnBlock2.TabStop = False
        Me.btnBlock2.UseVisualStyleBackColor = False
        '
        'btnBlock1
        '
        Me.btnBlock1.BackColor = System.Drawing.Color.White
        Me.btnBlock1.BackgroundImage = Global.BrasaVik.My.Resources.Resources.prompt_btn_block
        Me.btnBlock1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.btnBlock1.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnBlock1.FlatAppearance.BorderSize = 0
        Me.btnBlock1.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnBlock1.Font = New System.Drawing.Font("Open Sans", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnBlock1.Location = New System.Drawing.Point(366, 283)
        Me.btnBlock1.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.btnBlock1.Name = "btnBlock1"
        Me.btnBlock1.Size = New System.Drawing.Size(184, 67)
        Me.btnBlock1.TabIndex = 8
        Me.btnBlock1.TabStop = False
        Me.btnBlock1.UseVisualStyleBackColor = False
        Me.btnBlock1.Visible = False
        '
        'btnBlock
        '
        Me.btnBlock.BackColor = System.Drawing.Color.Transparent
        Me.btnBlock.BackgroundImage = Global.BrasaVik.My.Resources.Resources.img_btn_Prompt_Information_Website
        Me.btnBlock.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.btnBlock.FlatAppearance.BorderSize = 0
        Me.btnBlock.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnBlock.Location = New System.Drawing.Point(183, 283)
        Me.btnBlock.Name = "btnBlock"
        Me.btnBlock.Size = New System.Drawing.Size(184, 67)
        Me.btnBlock.TabIndex = 11
        Me.btnBlock.TabStop = False
        Me.btnBlock.UseVisualStyleBackColor = False
        Me.btnBlock.Visible = False
        '
        'PromptDetailsUrlAddress
        '
        Me.PromptDetailsUrlAddress.AutoSize = True
        Me.PromptDetailsUrlAddress.BackColor = System.Drawing.Color.Transparent
        Me.PromptDetailsUrlAddress.Font = New System.Drawing.Font("Open Sans", 9.0!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PromptDetailsUrlAddress.LinkColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(47, Byte), Integer), CType(CType(115, Byte), Integer))
        Me.PromptDetailsUrlAddress.Location = New System.Drawing.Point(272, 242)
        Me.PromptDetailsUrlAddress.Name = "PromptDetailsUrlAddress"
        Me.PromptDetailsUrlAddress.Size = New System.Drawing.Size(130, 20)
        Me.PromptDetailsUrlAddress.TabIndex = 12
        Me.PromptDetailsUrlAddress.TabStop = True
        Me.PromptDetailsUrlAddress.Text = "Website address"
        Me.PromptDetailsUrlAddress.Visible = False
        Me.PromptDetailsUrlAddress.VisitedLinkColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(47, Byte), Integer), CType(CType(115, Byte), Integer))
        '
        'btnInfoAction
        '
        Me.btnInfoAction.BackColor = System.Drawing.Color.Transparent
        Me.btnInfoAction.BackgroundImage = Global.BrasaVik.My.Resources.Resources.img_btn_Prompt_View_Details3
        Me.btnInfoAction.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.btnInfoAction.FlatAppearance.BorderSize = 0
        Me.btnInfoAction.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnInfoAction.Location = New System.Drawing.Point(366, 283)
        Me.btnInfoAction.Name = "btnInfoAction"
        Me.btnInfoAction.Size = New System.Drawing.Size(184, 67)
        Me.btnInfoAction.TabIndex = 14
        Me.btnInfoAction.TabStop = False
        Me.btnInfoAction.UseVisualStyleBackColor = False
        Me.btnInfoAction.Visible = False
        '
        'tb_Exename_Program
        '
        Me.tb_Exename_Program.BackColor = System.Drawing.Color.White
        Me.tb_Exename_Program.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tb_Exename_Program.Cursor = System.Windows.Forms.Cursors.Hand
        Me.tb_Exename_Program.Font = New System.Drawing.Font("Open Sans", 9.0!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_Exename_Program.ForeColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(47, Byte), Integer), CType(CType(115, Byte), Integer))
        Me.tb_Exename_Program.Location = New System.Drawing.Point(40, 218)
        Me.tb_Exename_Program.Name = "tb_Exename_Program"
        Me.tb_Exename_Program.ReadOnly = True
        Me.tb_Exename_Program.Size = New System.Drawing.Size(220, 20)
        Me.tb_Exename_Program.TabIndex = 16
        Me.tb_Exename_Program.TabStop = False
        Me.tb_Exename_Program.Visible = False
        '
        'tb_Filename_Hash
        '
        Me.tb_Filename_Hash.BackColor = System.Drawing.Color.White
        Me.tb_Filename_Hash.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tb_Filename_Hash.Cursor = System.Windows.Forms.Cursors.Hand
        Me.tb_Filename_Hash.Font = New System.Drawing.Font("Open Sans", 9.0!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_Filename_Hash.ForeColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(47, Byte), Integer), CType(CType(115, Byte), Integer))
        Me.tb_Filename_Hash.Location = New System.Drawing.Point(40, 242)
        Me.tb_Filename_Hash.Name = "tb_Filename_Hash"
        Me.tb_Filename_Hash.ReadOnly = True
        Me.tb_Filename_Hash.Size = New System.Drawing.Size(220, 20)
        Me.tb_Filename_Hash.TabIndex = 17
        Me.tb_Filename_Hash.TabStop = False
        Me.tb_Filename_Hash.Visible = False
        '
        'tb_FilePath
        '
        Me.tb_FilePath.BackColor = System.Drawing.Color.White
        Me.tb_FilePath.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tb_FilePath.Cursor = System.Windows.Forms.Cursors.Hand
        Me.tb_FilePath.Font = New System.Drawing.Font("Open Sans", 9.0!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_FilePath.ForeColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(47, Byte), Integer), CType(CType(115, Byte), Integer))
        Me.tb_FilePath.Location = New System.Drawing.Point(275, 218)
        Me.tb_FilePath.Name = "tb_FilePath"
        Me.tb_FilePath.ReadOnly = True
        Me.tb_FilePath.Size = New System.Drawing.Size(220, 20)
        Me.tb_FilePath.TabIndex = 18
        Me.tb_FilePath.TabStop = False
        Me.tb_FilePath.Visible = False
        '
        'tb_Website
        '
        Me.tb_Website.BackColor = System.Drawing.Color.White
        Me.tb_Website.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tb_Website.Cursor = System.Windows.Forms.Cursors.Hand
        Me.tb_Website.Font = New System.Drawing.Font("Open Sans", 9.0!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_Website.ForeColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(47, Byte), Integer), CType(CType(115, Byte), Integer))
        Me.tb_Website.Location = New System.Drawing.Point(275, 242)
        Me.tb_Website.Name = "tb_Website"
        Me.tb_Website.ReadOnly = True
        Me.tb_Website.Size = New System.Drawing.Size(220, 20)
        Me.tb_Website.TabIndex = 19
        Me.tb_Website.TabStop = False
        Me.tb_Website.Visible = False
        '
        'FileBadge7
        '
        Me.FileBadge7.BackColor = System.Drawing.Color.White
        Me.FileBadge7.BackgroundImage = Global.BrasaVik.My.Resources.Resources.img_btn_badge_004
        Me.FileBadge7.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.FileBadge7.FlatAppearance.BorderSize = 0
        Me.FileBadge7.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.FileBadge7.Location = New System.Drawing.Point(0, 283)
        Me.FileBadge7.Name = "FileBadge7"
        Me.FileBadge7.Size = New System.Drawing.Size(184, 67)
        Me.FileBadge7.TabIndex = 20
        Me.FileBadge7.TabStop = False
        Me.FileBadge7.UseVisualStyleBackColor = False
        Me.FileBadge7.Visible = False
        '
        'FileBadge6
        '
        Me.FileBadge6.BackColor = System.Drawing.Color.Transparent
        Me.FileBadge6.BackgroundImage = Global.BrasaVik.My.Resources.Resources.img_btn_badge_006
        Me.FileBadge6.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.FileBadge6.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.FileBadge6.FlatAppearance.BorderSize = 0
        Me.FileBadge6.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent
        Me.FileBadge6.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent
        Me.FileBadge6.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.FileBadge6.Font = New System.Drawing.Font("Open Sans", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FileBadge6.Location = New System.Drawing.Point(525, 5)
        Me.FileBadge6.Margin = New System.Windows.Forms.Padding(2)
        Me.FileBadge6.Name = "FileBadge6"
        Me.FileBadge6.Size = New System.Drawing.Size(20, 20)
        Me.FileBadge6.TabIndex = 21
        Me.FileBadge6.TabStop = False
        Me.FileBadge6.UseVisualStyleBackColor = False
        '
        'FileBadge5
        '
        Me.FileBadge5.BackColor = System.Drawing.Color.White
        Me.FileBadge5.BackgroundImage = Global.BrasaVik.My.Resources.Resources.Img_btn_badge_021
        Me.FileBadge5.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.FileBadge5.FlatAppearance.BorderSize = 0
        Me.FileBadge5.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.FileBadge5.Font = New System.Drawing.Font("Open Sans", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FileBadge5.Location = New System.Drawing.Point(183, 283)
        Me.FileBadge5.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.FileBadge5.Name = "FileBadge5"
        Me.FileBadge5.Size = New System.Drawing.Size(184, 67)
        Me.FileBadge5.TabIndex = 22
        Me.FileBadge5.TabStop = False
        Me.FileBadge5.UseVisualStyleBackColor = False
        Me.FileBadge5.Visible = False
        '
        'FileBadge4
        '
        Me.FileBadge4.BackColor = System.Drawing.Color.White
        Me.FileBadge4.BackgroundImage = Global.BrasaVik.My.Resources.Resources.prompt_btn_block
        Me.FileBadge4.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.FileBadge4.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.FileBadge4.FlatAppearance.BorderSize = 0
        Me.FileBadge4.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.FileBadge4.Font = New System.Drawing.Font("Open Sans", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FileBadge4.Location = New System.Drawing.Point(366, 283)
        Me.FileBadge4.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.FileBadge4.Name = "FileBadge4"
        Me.FileBadge4.Size = New System.Drawing.Size(184, 67)
        Me.FileBadge4.TabIndex = 23
        Me.FileBadge4.TabStop = False
        Me.FileBadge4.UseVisualStyleBackColor = False
        Me.FileBadge4.Visible = False
        '
        'ProgramNameTitle
        '
        Me.ProgramNameTitle.BackColor = System.Drawing.Color.Transparent
        Me.ProgramNameTitle.Font = New System.Drawing.Font("Open Sans", 13.8!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.ProgramNameTitle.ForeColor = System.Drawing.Color.White
        Me.ProgramNameTitle.Location = New System.Drawing.Point(25, 45)
        Me.ProgramNameTitle.Margin = New System.Windows.Forms.Padding(0)
        Me.ProgramNameTitle.Name = "ProgramNameTitle"
        Me.ProgramNameTitle.Size = New System.Drawing.Size(500, 32)
        Me.ProgramNameTitle.TabIndex = 24
        Me.ProgramNameTitle.Text = "Program Name"
        '
        'HashCodeTitle
        '
        Me.HashCodeTitle.BackColor = System.Drawing.Color.Transparent
        Me.HashCodeTitle.Font = New System.Drawing.Font("Open Sans", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.HashCodeTitle.ForeColor = System.Drawing.Color.FromArgb(CType(CType(47, Byte), Integer), CType(CType(47, Byte), Integer), CType(CType(47, Byte), Integer))
        Me.HashCodeTitle.Location = New System.Drawing.Point(25, 212)
        Me.HashCodeTitle.Margin = New System.Windows.Forms.Padding(0)
        Me.HashCodeTitle.Name = "HashCodeTitle"
        Me.HashCodeTitle.Size = New System.Drawing.Size(500, 60)
        Me.HashCodeTitle.TabIndex = 25
        '
        'pbMain
        '
        Me.pbMain.BackColor = System.Drawing.Color.Transparent
        Me.pbMain.BackgroundImage = Global.BrasaVik.My.Resources.Resources.img_btn_badge_018
        Me.pbMain.Location = New System.Drawing.Point(0, 283)
        Me.pbMain.Name = "pbMain"
        Me.pbMain.Size = New System.Drawing.Size(184, 67)
        Me.pbMain.TabIndex = 27
        Me.pbMain.TabStop = False
        '
        'pbMain3
        '
        Me.pbMain3.BackColor = System.Drawing.Color.Transparent
        Me.pbMain3.BackgroundImage = Global.BrasaVik.My.Resources.Resources.img_btn_badge_018
        Me.pbMain3.Location = New System.Drawing.Point(183, 283)
        Me.pbMain3.Name = "pbMain3"
        Me.pbMain3.Size = New System.Drawing.Size(184, 67)
        Me.pbMain3.TabIndex = 28
        Me.pbMain3.TabStop = False
        '
        'tb_AllowBlock
        '
        Me.tb_AllowBlock.BackColor = System.Drawing.Color.Transparent
        Me.tb_AllowBlock.BackgroundImage = Global.BrasaVik.My.Resources.Resources.img_btn_badge_018
        Me.tb_AllowBlock.Location = New System.Drawing.Point(366, 283)
        Me.tb_AllowBlock.Name = "tb_AllowBlock"
        Me.tb_AllowBlock.Size = New System.Drawing.Size(184, 67)
        Me.tb_AllowBlock.TabIndex = 29
        Me.tb_AllowBlock.TabStop = False
        '
        'PromptDetailsUrl
        '
        Me.PromptDetailsUrl.AutoSize = True
        Me.PromptDetailsUrl.BackColor = System.Drawing.Color.FromArgb(CType(CType(247, Byte), Integer), CType(CType(247, Byte), Integer), CType(CType(247, Byte), Integer))
        Me.PromptDetailsUrl.Font = New System.Drawing.Font("Open Sans", 7.8!, System.Drawing.FontStyle.Underline, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.PromptDetailsUrl.LinkColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(47, Byte), Integer), CType(CType(115, Byte), Integer))
        Me.PromptDetailsUrl.Location = New System.Drawing.Point(394, 326)
        Me.PromptDetailsUrl.Name = "PromptDetailsUrl"
        Me.PromptDetailsUrl.Size = New System.Drawing.Size(127, 19)
        Me.PromptDetailsUrl.TabIndex = 30
        Me.PromptDetailsUrl.TabStop = True
        Me.PromptDetailsUrl.Text = "LinkLabel1"
        Me.PromptDetailsUrl.Visible = False
        Me.PromptDetailsUrl.VisitedLinkColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(47, Byte), Integer), CType(CType(115, Byte), Integer))
        '
        'pnlFilter
        '
        Me.pnlFilter.BackColor = System.Drawing.Color.White
        Me.pnlFilter.Controls.Add(Me.lMsgUrl)
        Me.pnlFilter.Controls.Add(Me.tbPromptAction2)
        Me.pnlFilter.Controls.Add(Me.lMsgType)
        Me.pnlFilter.Controls.Add(Me.lMsgState)
        Me.pnlFilter.Controls.Add(Me.pbPromptTypeIcon)
        Me.pnlFilter.Controls.Add(Me.lPromptType)
        Me.pnlFilter.Controls.Add(Me.lPromptInfoAction)
        Me.pnlFilter.Location = New System.Drawing.Point(0, 0)
        Me.pnlFilter.Name = "pnlFilter"
        Me.pnlFilter.Size = New System.Drawing.Size(366, 70)
        Me.pnlFilter.TabIndex = 34
        Me.pnlFilter.Visible = False
        '
        'lMsgUrl
        '
        Me.lMsgUrl.BackColor = System.Drawing.Color.White
        Me.lMsgUrl.Font = New System.Drawing.Font("Open Sans", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lMsgUrl.ForeColor = System.Drawing.Color.FromArgb(CType(CType(150, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(24, Byte), Integer))
        Me.lMsgUrl.Location = New System.Drawing.Point(318, 4)
        Me.lMsgUrl.Name = "lMsgUrl"
        Me.lMsgUrl.Size = New System.Drawing.Size(25, 20)
        Me.lMsgUrl.TabIndex = 45
        Me.lMsgUrl.Text = "0"
        Me.lMsgUrl.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tbPromptAction2
        '
        Me.tbPromptAction2.BackColor = System.Drawing.Color.White
        Me.tbPromptAction2.BackgroundImage = Global.BrasaVik.My.Resources.Resources.ico_btn_close
        Me.tbPromptAction2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.tbPromptAction2.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.tbPromptAction2.FlatAppearance.BorderSize = 0
        Me.tbPromptAction2.FlatAppearance.MouseDownBackColor = System.Drawing.Color.White
        Me.tbPromptAction2.FlatAppearance.MouseOverBackColor = System.Drawing.Color.White
        Me.tbPromptAction2.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.tbPromptAction2.Font = New System.Drawing.Font("Open Sans", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tbPromptAction2.ForeColor = System.Drawing.Color.Transparent
        Me.tbPromptAction2.Location = New System.Drawing.Point(341, 5)
        Me.tbPromptAction2.Margin = New System.Windows.Forms.Padding(2)
        Me.tbPromptAction2.Name = "tbPromptAction2"
        Me.tbPromptAction2.Size = New System.Drawing.Size(20, 20)
        Me.tbPromptAction2.TabIndex = 41
        Me.tbPromptAction2.TabStop = False
        Me.tbPromptAction2.UseVisualStyleBackColor = False
        '
        'lMsgType
        '
        Me.lMsgType.AutoEllipsis = True
        Me.lMsgType.AutoSize = True
        Me.lMsgType.BackColor = System.Drawing.Color.White
        Me.lMsgType.Font = New System.Drawing.Font("Open Sans", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lMsgType.Location = New System.Drawing.Point(30, 46)
        Me.lMsgType.Margin = New System.Windows.Forms.Padding(0)
        Me.lMsgType.Name = "lMsgType"
        Me.lMsgType.Size = New System.Drawing.Size(38, 20)
        Me.lMsgType.TabIndex = 43
        Me.lMsgType.Text = "Worm"
        '
        'lMsgState
        '
        Me.lMsgState.AutoEllipsis = True
        Me.lMsgState.AutoSize = True
        Me.lMsgState.BackColor = System.Drawing.Color.White
        Me.lMsgState.Font = New System.Drawing.Font("Open Sans Semibold", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lMsgState.ForeColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(47, Byte), Integer), CType(CType(115, Byte), Integer))
        Me.lMsgState.Location = New System.Drawing.Point(29, 10)
        Me.lMsgState.Margin = New System.Windows.Forms.Padding(0)
        Me.lMsgState.Name = "lMsgState"
        Me.lMsgState.Size = New System.Drawing.Size(286, 25)
        Me.lMsgState.TabIndex = 38
        Me.lMsgState.Text = "This file was just blocked"
        '
        'pbPromptTypeIcon
        '
        Me.pbPromptTypeIcon.BackColor = System.Drawing.Color.White
        Me.pbPromptTypeIcon.BackgroundImage = Global.BrasaVik.My.Resources.Resources.ico_msg_action_learningmode
        Me.pbPromptTypeIcon.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.pbPromptTypeIcon.Location = New System.Drawing.Point(12, 12)
        Me.pbPromptTypeIcon.Name = "pbPromptTypeIcon"
        Me.pbPromptTypeIcon.Size = New System.Drawing.Size(16, 15)
        Me.pbPromptTypeIcon.TabIndex = 42
        Me.pbPromptTypeIcon.TabStop = False
        '
        'lPromptType
        '
        Me.lPromptType.AutoEllipsis = True
        Me.lPromptType.AutoSize = True
        Me.lPromptType.BackColor = System.Drawing.Color.White
        Me.lPromptType.Font = New System.Drawing.Font("Open Sans", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lPromptType.Location = New System.Drawing.Point(30, 46)
        Me.lPromptType.Margin = New System.Windows.Forms.Padding(0)
        Me.lPromptType.Name = "lPromptType"
        Me.lPromptType.Size = New System.Drawing.Size(69, 20)
        Me.lPromptType.TabIndex = 40
        Me.lPromptType.Text = "Trojan"
        '
        'lPromptInfoAction
        '
        Me.lPromptInfoAction.AutoEllipsis = True
        Me.lPromptInfoAction.AutoSize = True
        Me.lPromptInfoAction.BackColor = System.Drawing.Color.White
        Me.lPromptInfoAction.Font = New System.Drawing.Font("Open Sans", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lPromptInfoAction.Location = New System.Drawing.Point(30, 31)
        Me.lPromptInfoAction.Margin = New System.Windows.Forms.Padding(0)
        Me.lPromptInfoAction.Name = "lPromptInfoAction"
        Me.lPromptInfoAction.Size = New System.Drawing.Size(400, 20)
        Me.lPromptInfoAction.TabIndex = 39
        Me.lPromptInfoAction.Text = "Access a new Website"
        '
        'pnlPrompt
        '
        Me.pnlPrompt.BackColor = System.Drawing.Color.White
        Me.pnlPrompt.BackgroundImage = Global.BrasaVik.My.Resources.Resources.prompt_bg
        Me.pnlPrompt.Controls.Add(Me.tb_AllowAlways)
        Me.pnlPrompt.Controls.Add(Me.tb_AllowHour)
        Me.pnlPrompt.Controls.Add(Me.ProgramNameTitle)
        Me.pnlPrompt.Controls.Add(Me.tb_AllowToday)
        Me.pnlPrompt.Controls.Add(Me.btnX)
        Me.pnlPrompt.Controls.Add(Me.FileBadge6)
        Me.pnlPrompt.Controls.Add(Me.PromptDetailsUrl)
        Me.pnlPrompt.Controls.Add(Me.PromptDetailsUrlAddress)
        Me.pnlPrompt.Controls.Add(Me.FileBadge5)
        Me.pnlPrompt.Controls.Add(Me.btnBadge)
        Me.pnlPrompt.Controls.Add(Me.btnBlock2)
        Me.pnlPrompt.Controls.Add(Me.FileBadge4)
        Me.pnlPrompt.Controls.Add(Me.btnBlock1)
        Me.pnlPrompt.Controls.Add(Me.FileBadge7)
        Me.pnlPrompt.Controls.Add(Me.btnInfoAction)
        Me.pnlPrompt.Controls.Add(Me.tb_Exename_Program)
        Me.pnlPrompt.Controls.Add(Me.btnBlock)
        Me.pnlPrompt.Controls.Add(Me.tb_Filename_Hash)
        Me.pnlPrompt.Controls.Add(Me.tb_Website)
        Me.pnlPrompt.Controls.Add(Me.tb_FilePath)
        Me.pnlPrompt.Controls.Add(Me.HashCodeTitle)
        Me.pnlPrompt.Controls.Add(Me.pbMain)
        Me.pnlPrompt.Controls.Add(Me.pbMain3)
        Me.pnlPrompt.Controls.Add(Me.tb_AllowBlock)
        Me.pnlPrompt.Location = New System.Drawing.Point(0, 0)
        Me.pnlPrompt.Name = "pnlPrompt"
        Me.pnlPrompt.Size = New System.Drawing.Size(550, 350)
        Me.pnlPrompt.TabIndex = 35
        Me.pnlPrompt.Visible = False
        '
        'tb_AllowAlways
        '
        Me.tb_AllowAlways.AutoEllipsis = True
        Me.tb_AllowAlways.BackColor = System.Drawing.Color.Transparent
        Me.tb_AllowAlways.Font = New System.Drawing.Font("Open Sans", 10.2!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_AllowAlways.ForeColor = System.Drawing.Color.White
        Me.tb_AllowAlways.Location = New System.Drawing.Point(40, 80)
        Me.tb_AllowAlways.Margin = New System.Windows.Forms.Padding(0)
        Me.tb_AllowAlways.Name = "tb_AllowAlways"
        Me.tb_AllowAlways.Size = New System.Drawing.Size(485, 60)
        Me.tb_AllowAlways.TabIndex = 36
        Me.tb_AllowAlways.Text = "Would you create a new search, for the following element?"
        '
        'tb_AllowHour
        '
        Me.tb_AllowHour.BackColor = System.Drawing.Color.Transparent
        Me.tb_AllowHour.Font = New System.Drawing.Font("Open Sans Semibold", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_AllowHour.ForeColor = System.Drawing.Color.FromArgb(CType(CType(24, Byte), Integer), CType(CType(47, Byte), Integer), CType(CType(115, Byte), Integer))
        Me.tb_AllowHour.Location = New System.Drawing.Point(25, 160)
        Me.tb_AllowHour.Margin = New System.Windows.Forms.Padding(0)
        Me.tb_AllowHour.Name = "tb_AllowHour"
        Me.tb_AllowHour.Size = New System.Drawing.Size(500, 20)
        Me.tb_AllowHour.TabIndex = 35
        Me.tb_AllowHour.Text = "APPLICATION"
        Me.tb_AllowHour.Visible = False
        '
        'tb_AllowToday
        '
        Me.tb_AllowToday.BackColor = System.Drawing.Color.Transparent
        Me.tb_AllowToday.Font = New System.Drawing.Font("Open Sans Semibold", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.tb_AllowToday.ForeColor = System.Drawing.Color.White
        Me.tb_AllowToday.Location = New System.Drawing.Point(251, 5)
        Me.tb_AllowToday.Name = "tb_AllowToday"
        Me.tb_AllowToday.Size = New System.Drawing.Size(263, 20)
        Me.tb_AllowToday.TabIndex = 34
        Me.tb_AllowToday.Text = "APPLICATION BRASAVIK"
        Me.tb_AllowToday.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btnX
        '
        Me.btnX.BackColor = System.Drawing.Color.Transparent
        Me.btnX.Font = New System.Drawing.Font("Open Sans", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btnX.ForeColor = System.Drawing.Color.FromArgb(CType(CType(150, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(24, Byte), Integer))
        Me.btnX.Location = New System.Drawing.Point(25, 175)
        Me.btnX.Margin = New System.Windows.Forms.Padding(0)
        Me.btnX.Name = "btnX"
        Me.btnX.Size = New System.Drawing.Size(500, 20)
        Me.btnX.TabIndex = 31
        Me.btnX.Text = "Message in bold red"
        Me.btnX.Visible = False
        '
        'UserPrompt
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(550, 350)
        Me.Controls.Add(Me.pnlFilter)
        Me.Controls.Add(Me.pnlPrompt)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Margin = New System.Windows.Forms.Padding(3, 2, 3, 2)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "UserPrompt"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "BrasaVik™"
        CType(Me.pbMain, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.pbMain3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.tb_AllowBlock, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlFilter.ResumeLayout(False)
        Me.pnlFilter.PerformLayout()
        CType(Me.pbPromptTypeIcon, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlPrompt.ResumeLayout(False)
        Me.pnlPrompt.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnBadge As System.Windows.Forms.Button
    Friend WithEvents btnBlock2 As System.Windows.Forms.Button
    Friend WithEvents btnBlock1 As System.Windows.Forms.Button
    Friend WithEvents btnBlock As System.Windows.Forms.Button
    Friend WithEvents PromptDetailsUrlAddress As System.Windows.Forms.LinkLabel
    Friend WithEvents btnInfoAction As System.Windows.Forms.Button
    Friend WithEvents tb_Exename_Program As System.Windows.Forms.TextBox
    Friend WithEvents tb_Filename_Hash As System.Windows.Forms.TextBox
    Friend WithEvents tb_FilePath As System.Windows.Forms.TextBox
    Friend WithEvents tb_Website As System.Windows.Forms.TextBox
    Friend WithEvents FileBadge7 As System.Windows.Forms.Button
    ''' <summary>
    ''' A 20x20 button at the top-right corner of the background panel that returns Cancel.
    ''' </summary>
    Friend WithEvents FileBadge6 As System.Windows.Forms.Button
    Friend WithEvents FileBadge5 As System.Windows.Forms.Button
    Friend WithEvents FileBadge4 As System.Windows.Forms.Button
    Friend WithEvents ProgramNameTitle As System.Windows.Forms.Label
    Friend WithEvents HashCodeTitle As System.Windows.Forms.Label
    Friend WithEvents pbMain As System.Windows.Forms.PictureBox
    Friend WithEvents pbMain3 As System.Windows.Forms.PictureBox
    ''' <summary>
    ''' A PictureBox, despite its prefix.
    ''' </summary>
    Friend WithEvents tb_AllowBlock As System.Windows.Forms.PictureBox
    Friend WithEvents PromptDetailsUrl As System.Windows.Forms.LinkLabel
    Friend WithEvents pnlFilter As System.Windows.Forms.Panel
    ''' <summary>
    ''' Starts as a right-aligned "0" beside the notice panel's close button.
    ''' </summary>
    Friend WithEvents lMsgUrl As System.Windows.Forms.Label
    Friend WithEvents tbPromptAction2 As System.Windows.Forms.Button
    Friend WithEvents lMsgType As System.Windows.Forms.Label
    Friend WithEvents lMsgState As System.Windows.Forms.Label
    Friend WithEvents pbPromptTypeIcon As System.Windows.Forms.PictureBox
    Friend WithEvents lPromptType As System.Windows.Forms.Label
    Friend WithEvents lPromptInfoAction As System.Windows.Forms.Label
    Friend WithEvents pnlPrompt As System.Windows.Forms.Panel
    Friend WithEvents tb_AllowAlways As System.Windows.Forms.Label
    Friend WithEvents tb_AllowHour As System.Windows.Forms.Label
    Friend WithEvents tb_AllowToday As System.Windows.Forms.Label
    ''' <summary>
    ''' A Label, not a Button, so it has no DialogResult.
    ''' </summary>
    Friend WithEvents btnX As System.Windows.Forms.Label
End Class
