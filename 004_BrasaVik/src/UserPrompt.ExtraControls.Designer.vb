Partial Public Class UserPrompt
    Inherits System.Windows.Forms.Form

    Friend WithEvents btnQButton2 As System.Windows.Forms.Button
    Friend WithEvents btnAllow As System.Windows.Forms.Button
    Friend WithEvents btnSandbox As System.Windows.Forms.Button
    Friend WithEvents linkMoreInfo As System.Windows.Forms.LinkLabel
    Friend WithEvents btnInvite As System.Windows.Forms.Button
    Friend WithEvents lblEmailTo As System.Windows.Forms.TextBox
    Friend WithEvents lblEmailFrom As System.Windows.Forms.TextBox
    Friend WithEvents lblEmailTitle As System.Windows.Forms.TextBox
    Friend WithEvents lblEmailBody As System.Windows.Forms.TextBox
    Friend WithEvents btnSend As System.Windows.Forms.Button
    Friend WithEvents txtMin As System.Windows.Forms.Button
    Friend WithEvents txtMax As System.Windows.Forms.Button
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents lblAppTitle As System.Windows.Forms.Label
    Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents pictureFileIcon As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents linkWhatInfo As System.Windows.Forms.LinkLabel
    Friend WithEvents pnlLogo As System.Windows.Forms.Panel
    Friend WithEvents lblAppName As System.Windows.Forms.Label
    Friend WithEvents logoBox As System.Windows.Forms.PictureBox
    Friend WithEvents btnQButton3 As System.Windows.Forms.Button
    Friend WithEvents lblQ3Part1 As System.Windows.Forms.Label
    Friend WithEvents lblQ3Part2 As System.Windows.Forms.Label
    Friend WithEvents lblAskQuestion3 As System.Windows.Forms.Label
    Friend WithEvents pnlTitle As System.Windows.Forms.Panel
    Friend WithEvents lblTitle As System.Windows.Forms.Label
    Friend WithEvents tip1 As System.Windows.Forms.Label
    Friend WithEvents tip2 As System.Windows.Forms.Label
    Friend WithEvents tip3 As System.Windows.Forms.Label
    Friend WithEvents tip4 As System.Windows.Forms.Label
End Class
