<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class HowItWorks
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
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
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(HowItWorks))
        Me.btn_Exit = New System.Windows.Forms.Button()
        Me.btn_How = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btn_Exit
        '
        Me.btn_Exit.Font = New System.Drawing.Font(Global.BrasaVik.My.Resources.Resources.MLFont, 10.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_Exit.Location = New System.Drawing.Point(923, 7)
        Me.btn_Exit.Name = "btn_Exit"
        Me.btn_Exit.Size = New System.Drawing.Size(93, 36)
        Me.btn_Exit.TabIndex = 0
        Me.btn_Exit.Text = Global.BrasaVik.My.Resources.Resources.CancelButtonText
        Me.btn_Exit.UseVisualStyleBackColor = True
        '
        'btn_How
        '
        Me.btn_How.Font = New System.Drawing.Font(Global.BrasaVik.My.Resources.Resources.MLFont, 10.8!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.btn_How.Location = New System.Drawing.Point(923, 7)
        Me.btn_How.Name = "btn_How"
        Me.btn_How.Size = New System.Drawing.Size(93, 36)
        Me.btn_How.TabIndex = 1
        Me.btn_How.Text = Global.BrasaVik.My.Resources.Resources.NextButtonText
        Me.btn_How.UseVisualStyleBackColor = True
        '
        'HowItWorks
        '
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None
        Me.BackgroundImage = Global.BrasaVik.My.Resources.Resources.Settings_Image
        Me.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None
        Me.ClientSize = New System.Drawing.Size(1024, 500)
        Me.Controls.Add(Me.btn_How)
        Me.Controls.Add(Me.btn_Exit)
        Me.DoubleBuffered = True
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = Global.BrasaVik.My.Resources.Resources.FormText
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = Global.BrasaVik.My.Resources.Resources.FormText
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents btn_Exit As System.Windows.Forms.Button
    Friend WithEvents btn_How As System.Windows.Forms.Button
End Class
