''' <summary>
''' Shows a how-it-works image on load only while the startup setting is on, then clears and saves
''' that setting so later loads open on the settings image. The two buttons take turns being
''' visible, switching the background between the settings image and the hidden image.
''' </summary>
Public Class HowItWorks
    Sub New()
        _isSlideShowEnabled = GlobalVariables.ShowSlideShowOnTheStartUp
        InitializeComponent()
        _Main = My.Forms.Main
    End Sub

    Public _Main As Main
    Private _isSlideShowEnabled As Boolean

    Private Sub Exit_Click(sender As Object, e As EventArgs) Handles btn_Exit.Click
        ' The first exit click after the slideshow only swaps in the settings image and keeps this
        ' button visible.
        If _isSlideShowEnabled Then
            _isSlideShowEnabled = False
            Me.BackgroundImage = My.Resources.Settings_Image
        Else
            Me.BackgroundImage = My.Resources.HiddenDisableImage
            btn_Exit.Hide()
            btn_How.Show()
        End If
    End Sub

    Private Sub How_Click(sender As Object, e As EventArgs) Handles btn_How.Click
        Me.BackgroundImage = My.Resources.Settings_Image
        btn_How.Hide()
        btn_Exit.Show()
    End Sub

    Private Sub HowItWorks_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If _isSlideShowEnabled Then
            Me.BackgroundImage = My.Resources.How_It_Works
        Else
            Me.BackgroundImage = My.Resources.Settings_Image
        End If
        btn_How.Hide()
        btn_Exit.Show()
        GlobalVariables.ShowSlideShowOnTheStartUp = False
        ' Stores the cleared flag in settings.
        VSSettings.BooleanItem("ShowSlideShowOnTheStartUp") = GlobalVariables.ShowSlideShowOnTheStartUp
    End Sub

End Class
