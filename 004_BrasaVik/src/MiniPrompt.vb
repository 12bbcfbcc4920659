Imports System.Threading

Public Class MiniPrompt

    ''' <summary>
    ''' The message label (the settings window names it so).
    ''' </summary>
    Friend Function MessageLabel() As Label
        Return MainMessageLabel
    End Function
    ' This is delegate for adding an event from a thread external to the
    ' main User Prompt form.
    Delegate Sub UpdateUserPromptFormDelegate()

    ' This is a delegate for closing the main User Prompt form in a thread safe way
    Delegate Sub CloseFormDelegate()

    Public _Main As Main

    ' Seconds before the prompt closes on its own
    Public Const DefaultTimeOutValue As Integer = 60

    ' The message label (Main.Shown names it so)
    Public ReadOnly Property PromptLB As Label
        Get
            Return MainMessageLabel
        End Get
    End Property

    ' This is to store the messsage that is passed in to display on the form
    Dim mFormMessage As String

    ' This store the processitem object that is passed to the form
    Dim mProcessItem As ProcessItem

    ' This will store the VirusTotalEngineCount to display on the form's panel
    Dim mVirusTotalEngineCount As Integer

    ' This stores what kind of User Prompt that will be displayed
    Dim mShowVirusTotalPanel As Boolean

    ' This stores the timer created to update the form
    Dim UpdateUserPromptFormTimer As System.Threading.Timer

    ' This stores the time left before the User Prompt form closes on its own
    Dim mTimeLeft As Integer = DefaultTimeOutValue

    ' Creates flag to check if the cursor is over the form
    Dim mMouseOverForm As Boolean = False

    Sub New(ByVal miniPromptMessage As String, ByVal processItem As ProcessItem, ByVal VirusTotalEngineCount As Integer, ByVal showVirusTotalPanel As Boolean)
        InitializeComponent()
        _Main = MainModule.Default.GetMain

        mFormMessage = miniPromptMessage
        mProcessItem = processItem
        mVirusTotalEngineCount = VirusTotalEngineCount
        mShowVirusTotalPanel = showVirusTotalPanel

        UpdateUserPromptFormTimer = New System.Threading.Timer(AddressOf UPFormTimerUpdate, Nothing, 1, 1000)

        AddHandler Me.Paint, AddressOf MiniPrompt_Paint
        AddHandler CaptionBar.Paint, AddressOf CaptionBar_Paint
    End Sub


    Private Sub MiniPrompt_OnShown(sender As Object, e As EventArgs) Handles Me.Shown
        Me.TopMost = True
    End Sub

    Private Sub MiniPrompt_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Waits for a running timer callback, which invokes onto this form's handle
        Using callbacksDone As New ManualResetEvent(False)
            If UpdateUserPromptFormTimer.Dispose(callbacksDone) Then callbacksDone.WaitOne()
        End Using
    End Sub

    Private Sub UpdateUserPromptForm()
        lblTimeLeft.Text = mTimeLeft
    End Sub

    Private Sub CloseForm()
        Me.Close()
    End Sub

    Private Sub UPFormTimerUpdate(state As Object)

        ' The form is not shown yet
        If Not IsHandleCreated Then Return

        If mMouseOverForm Then

            ' Resets time left if the cusor is over the prompt
            mTimeLeft = DefaultTimeOutValue

        Else

            ' Count down
            mTimeLeft -= 1

        End If

        ' Launches code on UI thread to update form and perform the logic on whether to update in the thread safe way or not
        Select Case True

            Case Me.InvokeRequired
                BeginInvoke(New UpdateUserPromptFormDelegate(AddressOf UpdateUserPromptForm))


            Case Else
                UpdateUserPromptForm()

        End Select


        Select Case mTimeLeft

            Case 0  ' No more time left

                Select Case True

                    Case Me.InvokeRequired
                        BeginInvoke(New CloseFormDelegate(AddressOf CloseForm))


                    Case Else
                        Me.Close()

                End Select


        End Select

    End Sub

    Private Sub MiniPrompt_OnLoad(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim PopUpXpos As Integer
        Dim PopUpYpos As Integer
        Dim shiftRight As Integer
        Dim sizeOfWorkingArea As Rectangle

        Dim TitleBarMaxWidth As Integer
        Dim TitleBarMaxHeight As Integer

        Dim maxLabelWidth As Integer
        Dim workingArea As Rectangle

        If Not mShowVirusTotalPanel Then

            CaptionBar.Visible = False

            If Versions.VersionOfWindows >= 1.5 Then

                MainMessageLabel.Font = New Font("", 10)

            ElseIf Versions.VersionOfWindows >= 1.25 Then

                MainMessageLabel.Font = New Font("", 12)

            ElseIf Versions.VersionOfWindows < 1.25 Then

                MainMessageLabel.Font = New Font("", 14)

            End If

            MainMessageLabel.Text = mFormMessage

            sizeOfWorkingArea = Screen.GetWorkingArea(New Point())
            PopUpXpos = sizeOfWorkingArea.Right - Me.Width
            PopUpYpos = sizeOfWorkingArea.Bottom - Me.Height

            Me.Location = New Point(PopUpXpos, PopUpYpos)

            FormHelper.AnimateWindow(Me, True, False)

        Else

            PictureBox1.Visible = False
            MainMessageLabel.Visible = False

            If mShowVirusTotalPanel Then

                Select Case mFormMessage

                    Case Is = "VirusTotal"

                        lblEngines.Text = "VirusTotal Result"
                        InforLbl_2.Text = ""
                        InforLbl_0.Text = "Engines"
                        lblTimeLeft.Visible = False

                    Case Is = "OpenInSandbox"

                        lblEngines.Text = "Original Process Location"
                        InforLbl_2.Text = ""
                        InforLbl_0.Text = "Time Left"
                        lblTimeLeft.Visible = False

                    Case Else

                        lblTimeLeft.ForeColor = ColorTranslator.FromHtml("")
                        lblEngines.Text = "Process Location"
                        InforLbl_2.Text = mProcessItem.ProcessPath.Replace("\??\", "").ToUpper()
                        InforLbl_0.Text = "" & mVirusTotalEngineCount & "/42"

                End Select

            Else

                InforLbl_0.Text = mProcessItem.ProcessPath.Replace("\??\", "")

            End If

            '************************************************************ Dynamic Resizing  ******************************************************
            ' Calculates the Titlebar Width based on which strings the longest 
            maxLabelWidth = lblEngines.Width
            If InforLbl_2.Width > maxLabelWidth Then maxLabelWidth = InforLbl_2.Width
            If InforLbl_0.Width > maxLabelWidth Then maxLabelWidth = InforLbl_0.Width
            If lblCloseMessage.Width > maxLabelWidth Then maxLabelWidth = lblCloseMessage.Width
            '*************************************************************************************************************************************

            TitleBarMaxWidth = lblEngines.Left + maxLabelWidth + lblTimeLeft.Width + BtnClose.Width

            If Versions.VersionOfWindows >= 1.5 Then

                ' Set Max Width at 517 if it is greater than that number
                If TitleBarMaxWidth > 517 Then

                    TitleBarMaxWidth = 517

                End If
            Else

                If Versions.VersionOfWindows >= 1.25 Then

                    ' Set Max Width at 435 if it is greater than that number
                    If TitleBarMaxWidth > 435 Then

                        TitleBarMaxWidth = 435

                    End If

                ElseIf Versions.VersionOfWindows < 1.25 Then

                    ' Set Max Width at 366 if it is greater than that number
                    If TitleBarMaxWidth > 366 Then

                        TitleBarMaxWidth = 366

                    End If

                End If

            End If

            InforLbl_2.MaximumSize = New Size(TitleBarMaxWidth - (InforLbl_2.Left) - 11, 0)

            ' adjusts the title bar's height
            TitleBarMaxHeight = (lblEngines.Height) + (InforLbl_2.Height) + (InforLbl_0.Height) + 20


            If lblCloseMessage.Text = "no action" Then

                lblCloseMessage.Visible = False

            Else

                TitleBarMaxHeight += lblCloseMessage.Height
                lblCloseMessage.Location = New Point(InforLbl_0.Left, (InforLbl_0.Top + InforLbl_0.Height))

            End If

            Me.Size = New Size(TitleBarMaxWidth, TitleBarMaxHeight)
            CaptionBar.Size = Me.Size

            lblEngines.Location = New Point((PictureBox4.Left + PictureBox4.Width + 1), (((PictureBox4.Top + PictureBox4.Height / 2) - (lblEngines.Height / 2))))
            InforLbl_2.Location = New Point(lblEngines.Left, (lblEngines.Top + lblEngines.Height))
            InforLbl_0.Location = New Point(InforLbl_2.Left, (InforLbl_2.Top + InforLbl_2.Height))
            lblCloseMessage.Location = New Point(InforLbl_0.Left, (InforLbl_0.Top + InforLbl_0.Height))

            BtnClose.Location = New Point(TitleBarMaxWidth - 25, 5)

            lblTimeLeft.Height = BtnClose.Height

            If Versions.VersionOfWindows >= 1.5 Then

                lblTimeLeft.Location = New Point(BtnClose.Left - lblTimeLeft.Width + 1, BtnClose.Top - 3)

            ElseIf Versions.VersionOfWindows >= 1.25 Then

                lblTimeLeft.Location = New Point(BtnClose.Left - lblTimeLeft.Width + 1, BtnClose.Top - 2)

            ElseIf Versions.VersionOfWindows < 1.25 Then

                lblTimeLeft.Location = New Point(BtnClose.Left - lblTimeLeft.Width + 1, BtnClose.Top - 1)

            End If

            workingArea = Screen.GetWorkingArea(New Point())
            shiftRight = workingArea.Right - Me.Width

            Me.Location = New Point(shiftRight, workingArea.Top)

            FormHelper.AnimateWindow(Me, True, True)

            mTimeLeft = DefaultTimeOutValue

        End If

    End Sub

    Private Sub CaptionBar_MouseEnter(sender As Object, e As EventArgs) Handles CaptionBar.MouseEnter

        mMouseOverForm = True

    End Sub

    Private Sub CaptionBar_MouseLeave(sender As Object, e As EventArgs) Handles CaptionBar.MouseLeave

        ' Prevents the form from closing if the cursor leaves the icon, but still inside the prompt
        If Me.ClientRectangle.Contains(Me.PointToClient(MousePosition)) Then Return

        mMouseOverForm = False

    End Sub

    Private Sub TitleBarPanel_MouseEnter(sender As Object, e As EventArgs) Handles CaptionBar.MouseEnter

        mMouseOverForm = True

    End Sub

    Private Sub TitleBarPanel_MouseLeave(sender As Object, e As EventArgs) Handles CaptionBar.MouseLeave

        ' Prevents the form from closing if the cursor leaves the icon, but still inside the prompt
        If Me.ClientRectangle.Contains(Me.PointToClient(MousePosition)) Then Return

        mMouseOverForm = False

    End Sub

    Private Sub PictureBox4_MouseEnter(sender As Object, e As EventArgs) Handles PictureBox4.MouseEnter

        mMouseOverForm = True

    End Sub

    Private Sub PictureBox4_MouseLeave(sender As Object, e As EventArgs) Handles PictureBox4.MouseLeave

        ' Prevents the form from closing if the cursor leaves the icon, but still inside the prompt
        If Me.ClientRectangle.Contains(Me.PointToClient(MousePosition)) Then Return

        mMouseOverForm = False

    End Sub

    Private Sub lblTimeLeft_MouseEnter(sender As Object, e As EventArgs) Handles lblTimeLeft.MouseEnter

        mMouseOverForm = True

    End Sub

    Private Sub lblTimeLeft_MouseLeave(sender As Object, e As EventArgs) Handles lblTimeLeft.MouseLeave

        ' Prevents the form from closing if the cursor leaves the icon, but still inside the prompt
        If Me.ClientRectangle.Contains(Me.PointToClient(MousePosition)) Then Return

        mMouseOverForm = False

    End Sub

    Private Sub BtnClose_MouseEnter(sender As Object, e As EventArgs) Handles BtnClose.MouseEnter

        mMouseOverForm = True

    End Sub

    Private Sub BtnClose_MouseLeave(sender As Object, e As EventArgs) Handles BtnClose.MouseLeave

        ' Prevents the form from closing if the cursor leaves the icon, but still inside the prompt
        If Me.ClientRectangle.Contains(Me.PointToClient(MousePosition)) Then Return

        mMouseOverForm = False

    End Sub

    Private Sub lblEngines_MouseEnter(sender As Object, e As EventArgs) Handles lblEngines.MouseEnter

        mMouseOverForm = True

    End Sub

    Private Sub lblEngines_MouseLeave(sender As Object, e As EventArgs) Handles lblEngines.MouseLeave

        ' Prevents the form from closing if the cursor leaves the icon, but still inside the prompt
        If Me.ClientRectangle.Contains(Me.PointToClient(MousePosition)) Then Return

        mMouseOverForm = False

    End Sub

    Private Sub InforLbl_2_MouseEnter(sender As Object, e As EventArgs) Handles InforLbl_2.MouseEnter

        mMouseOverForm = True

    End Sub

    Private Sub InforLbl_2_MouseLeave(sender As Object, e As EventArgs) Handles InforLbl_2.MouseLeave

        ' Prevents the form from closing if the cursor leaves the icon, but still inside the prompt
        If Me.ClientRectangle.Contains(Me.PointToClient(MousePosition)) Then Return

        mMouseOverForm = False

    End Sub

    Private Sub InforLbl_0_MouseEnter(sender As Object, e As EventArgs) Handles InforLbl_0.MouseEnter

        mMouseOverForm = True

    End Sub

    Private Sub InforLbl_0_MouseLeave(sender As Object, e As EventArgs) Handles InforLbl_0.MouseLeave

        ' Prevents the form from closing if the cursor leaves the icon, but still inside the prompt
        If Me.ClientRectangle.Contains(Me.PointToClient(MousePosition)) Then Return

        mMouseOverForm = False

    End Sub

    Private Sub lblCloseMessage_MouseEnter(sender As Object, e As EventArgs) Handles lblCloseMessage.MouseEnter

        mMouseOverForm = True

    End Sub

    Private Sub lblCloseMessage_MouseLeave(sender As Object, e As EventArgs) Handles lblCloseMessage.MouseLeave

        ' Prevents the form from closing if the cursor leaves the icon, but still inside the prompt
        If Me.ClientRectangle.Contains(Me.PointToClient(MousePosition)) Then Return

        mMouseOverForm = False

    End Sub

    'Close the form if it is clicked
    Private Sub CaptionBar_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles CaptionBar.MouseDown
        CloseForm()
    End Sub

    Private Sub lblEngines_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lblEngines.MouseDown
        CloseForm()
    End Sub

    Private Sub InforLbl_2_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles InforLbl_2.MouseDown
        CloseForm()
    End Sub

    Private Sub InforLbl_0_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles InforLbl_0.MouseDown
        CloseForm()
    End Sub

    Private Sub lblCloseMessage_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles lblCloseMessage.MouseDown
        CloseForm()
    End Sub

    Private Sub PictureBox4_MouseDown(ByVal sender As Object, ByVal e As MouseEventArgs) Handles PictureBox4.MouseDown
        CloseForm()
    End Sub

    Private Sub BtnClose_MouseDown(sender As Object, e As MouseEventArgs) Handles BtnClose.MouseDown

        CloseForm()

    End Sub

    ' Frame of the prompt and of its caption bar
    Private Sub MiniPrompt_Paint(sender As Object, e As PaintEventArgs)
        ControlPaint.DrawBorder(e.Graphics, Me.ClientRectangle, Color.Gray, ButtonBorderStyle.Solid)
    End Sub

    Private Sub CaptionBar_Paint(sender As Object, e As PaintEventArgs)
        ControlPaint.DrawBorder(e.Graphics, CaptionBar.ClientRectangle, Color.Gray, ButtonBorderStyle.Solid)
    End Sub

End Class
