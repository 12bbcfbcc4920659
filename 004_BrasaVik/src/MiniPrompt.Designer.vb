<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MiniPrompt
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                UpdateUserPromptFormTimer.Dispose()
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MiniPrompt))
        Me.CaptionBar = New System.Windows.Forms.Panel()
        Me.lblTimeLeft = New System.Windows.Forms.Label()
        Me.BtnClose = New System.Windows.Forms.Button()
        Me.lblCloseMessage = New System.Windows.Forms.Label()
        Me.PictureBox4 = New System.Windows.Forms.PictureBox()
        Me.InforLbl_0 = New System.Windows.Forms.Label()
        Me.InforLbl_2 = New System.Windows.Forms.Label()
        Me.lblEngines = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.MainMessageLabel = New System.Windows.Forms.Label()
        Me.CaptionBar.SuspendLayout()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'CaptionBar
        '
        Me.CaptionBar.BackColor = System.Drawing.Color.White
        Me.CaptionBar.Controls.Add(Me.lblTimeLeft)
        Me.CaptionBar.Controls.Add(Me.BtnClose)
        Me.CaptionBar.Controls.Add(Me.lblCloseMessage)
        Me.CaptionBar.Controls.Add(Me.PictureBox4)
        Me.CaptionBar.Controls.Add(Me.InforLbl_0)
        Me.CaptionBar.Controls.Add(Me.InforLbl_2)
        Me.CaptionBar.Controls.Add(Me.lblEngines)
        Me.CaptionBar.Location = New System.Drawing.Point(0, 0)
        Me.CaptionBar.Name = ""
        Me.CaptionBar.Size = New System.Drawing.Size(306, 70)
        Me.CaptionBar.TabIndex = 36
        '
        'lblTimeLeft
        '
        Me.lblTimeLeft.BackColor = System.Drawing.Color.White
        Me.lblTimeLeft.Font = New System.Drawing.Font("", 7.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTimeLeft.ForeColor = System.Drawing.Color.FromArgb(CType(CType(150, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(24, Byte), Integer))
        Me.lblTimeLeft.Location = New System.Drawing.Point(260, 0)
        Me.lblTimeLeft.Name = ""
        Me.lblTimeLeft.Size = New System.Drawing.Size(25, 20)
        Me.lblTimeLeft.TabIndex = 46
        Me.lblTimeLeft.Text = "60"
        Me.lblTimeLeft.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'BtnClose
        '
        Me.BtnClose.BackColor = System.Drawing.Color.White
        Me.BtnClose.BackgroundImage = Global.BrasaVik.My.Resources.Resources.btnDFSNBT
        Me.BtnClose.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.BtnClose.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.BtnClose.FlatAppearance.BorderSize = 0
        Me.BtnClose.FlatAppearance.MouseDownBackColor = System.Drawing.Color.White
        Me.BtnClose.FlatAppearance.MouseOverBackColor = System.Drawing.Color.White
        Me.BtnClose.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.BtnClose.Font = New System.Drawing.Font("", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.BtnClose.ForeColor = System.Drawing.Color.Transparent
        Me.BtnClose.Location = New System.Drawing.Point(281, 5)
        Me.BtnClose.Margin = New System.Windows.Forms.Padding(2)
        Me.BtnClose.Name = ""
        Me.BtnClose.Size = New System.Drawing.Size(20, 20)
        Me.BtnClose.TabIndex = 41
        Me.BtnClose.TabStop = False
        Me.BtnClose.UseVisualStyleBackColor = False
        '
        'lblCloseMessage
        '
        Me.lblCloseMessage.AutoEllipsis = True
        Me.lblCloseMessage.AutoSize = True
        Me.lblCloseMessage.BackColor = System.Drawing.Color.White
        Me.lblCloseMessage.Font = New System.Drawing.Font("", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCloseMessage.Location = New System.Drawing.Point(30, 46)
        Me.lblCloseMessage.Margin = New System.Windows.Forms.Padding(0)
        Me.lblCloseMessage.Name = ""
        Me.lblCloseMessage.Size = New System.Drawing.Size(38, 20)
        Me.lblCloseMessage.TabIndex = 43
        Me.lblCloseMessage.Text = "close"
        '
        'PictureBox4
        '
        Me.PictureBox4.BackColor = System.Drawing.Color.White
        Me.PictureBox4.BackgroundImage = Global.BrasaVik.My.Resources.Resources.BackgroundImage
        Me.PictureBox4.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.PictureBox4.Location = New System.Drawing.Point(12, 12)
        Me.PictureBox4.Name = ""
        Me.PictureBox4.Size = New System.Drawing.Size(16, 15)
        Me.PictureBox4.TabIndex = 42
        Me.PictureBox4.TabStop = False
        '
        'InforLbl_0
        '
        Me.InforLbl_0.AutoEllipsis = True
        Me.InforLbl_0.AutoSize = True
        Me.InforLbl_0.BackColor = System.Drawing.Color.White
        Me.InforLbl_0.Font = New System.Drawing.Font("", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.InforLbl_0.Location = New System.Drawing.Point(30, 46)
        Me.InforLbl_0.Margin = New System.Windows.Forms.Padding(0)
        Me.InforLbl_0.Name = ""
        Me.InforLbl_0.Size = New System.Drawing.Size(69, 20)
        Me.InforLbl_0.TabIndex = 40
        Me.InforLbl_0.Text = "no action"
        '
        'InforLbl_2
        '
        Me.InforLbl_2.AutoEllipsis = True
        Me.InforLbl_2.AutoSize = True
        Me.InforLbl_2.BackColor = System.Drawing.Color.White
        Me.InforLbl_2.Font = New System.Drawing.Font("", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.InforLbl_2.Location = New System.Drawing.Point(30, 31)
        Me.InforLbl_2.Margin = New System.Windows.Forms.Padding(0)
        Me.InforLbl_2.Name = ""
        Me.InforLbl_2.Size = New System.Drawing.Size(300, 20)
        Me.InforLbl_2.TabIndex = 39
        Me.InforLbl_2.Text = "C:\..\det"
        '
        'lblEngines
        '
        Me.lblEngines.AutoEllipsis = True
        Me.lblEngines.AutoSize = True
        Me.lblEngines.BackColor = System.Drawing.Color.White
        Me.lblEngines.Font = New System.Drawing.Font("", 11.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblEngines.ForeColor = System.Drawing.Color.FromArgb(CType(CType(3, Byte), Integer), CType(CType(53, Byte), Integer), CType(CType(154, Byte), Integer))
        Me.lblEngines.Location = New System.Drawing.Point(29, 10)
        Me.lblEngines.Margin = New System.Windows.Forms.Padding(0)
        Me.lblEngines.Name = ""
        Me.lblEngines.Size = New System.Drawing.Size(176, 25)
        Me.lblEngines.TabIndex = 38
        Me.lblEngines.Text = "Filename"
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.White
        Me.PictureBox1.BackgroundImage = Global.BrasaVik.My.Resources.Resources.VirusPiece
        Me.PictureBox1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.PictureBox1.Location = New System.Drawing.Point(10, 10)
        Me.PictureBox1.Name = ""
        Me.PictureBox1.Size = New System.Drawing.Size(50, 56)
        Me.PictureBox1.TabIndex = 44
        Me.PictureBox1.TabStop = False
        '
        'MainMessageLabel
        '
        Me.MainMessageLabel.BackColor = System.Drawing.Color.White
        Me.MainMessageLabel.Font = New System.Drawing.Font("", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.MainMessageLabel.ForeColor = System.Drawing.Color.FromArgb(CType(CType(75, Byte), Integer), CType(CType(75, Byte), Integer), CType(CType(75, Byte), Integer))
        Me.MainMessageLabel.Location = New System.Drawing.Point(71, 1)
        Me.MainMessageLabel.Name = ""
        Me.MainMessageLabel.Size = New System.Drawing.Size(234, 64)
        Me.MainMessageLabel.TabIndex = 25
        Me.MainMessageLabel.Text = "Malware Found"
        Me.MainMessageLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'MiniPrompt
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackColor = System.Drawing.Color.White
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.ClientSize = New System.Drawing.Size(306, 70)
        Me.ControlBox = False
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.MainMessageLabel)
        Me.Controls.Add(Me.CaptionBar)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
        Me.Icon = CType(resources.GetObject(""), System.Drawing.Icon)
        Me.Name = ""
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.TopMost = True
        Me.CaptionBar.ResumeLayout(False)
        Me.CaptionBar.PerformLayout()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents CaptionBar As System.Windows.Forms.Panel
    Friend WithEvents BtnClose As System.Windows.Forms.Button
    Friend WithEvents lblCloseMessage As System.Windows.Forms.Label
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents InforLbl_0 As System.Windows.Forms.Label
    Friend WithEvents InforLbl_2 As System.Windows.Forms.Label
    Friend WithEvents lblEngines As System.Windows.Forms.Label
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents MainMessageLabel As System.Windows.Forms.Label
    Friend WithEvents lblTimeLeft As System.Windows.Forms.Label
End Class
