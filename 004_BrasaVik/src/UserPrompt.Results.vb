' Lays out and shows the prompt form for a process in one of two layouts: a compact results panel
' (PanelResults), sized to its stacked labels, or a fixed 550x350 message layout (pxMsg) anchored
' to the bottom-right of the primary working area. DisplayVTResults chooses the path. If offline,
' it fills the labels and calls DisplayResults. If the detection text matches certain resource
' strings, it uses ShowUserPromptWithoutVTResults. Otherwise it calls ShowUserPrompt. Both
' PlaceUserPrompt and ShowUserPromptWithoutVTResults first check _promptMode, _autoAllow and
' _scanMode, and can call AllowProcess without showing anything. PlaceUserPrompt uses the shared
' AppState.NextPromptLeft to place successive prompts side by side.
Partial Public Class UserPrompt
    Inherits Form

    Private _scanMode As VSMode
    Private _promptMode As Integer
    Private _autoAllow As Boolean
    Private _isSigned As Boolean
    Private _countdown As Integer
    Private _allowOnTimeout As Boolean
    Private _timerLabelWidth As Integer

    ''' <summary>
    ''' The form height is the sum of the three label heights plus 20 pixels, plus the publisher
    ''' label's height only when that label has text. For example, label heights of 20, 20 and 20
    ''' give 80, or 100 with a publisher line of 20. The panel is given the same size, and the form
    ''' is pushed to the bottom of the working area of the screen at (0,0) while keeping its current
    ''' Left.
    ''' </summary>
    Private Sub DisplayResults()

        Dim PromptSizeIncrement1 As Integer
        PromptSizeIncrement1 = LabelDetectionType.Height + labelVTScore.Height + LabelName.Height + 20
        If Not LabelPublisherName.Text = "" Then
            PromptSizeIncrement1 = PromptSizeIncrement1 + LabelPublisherName.Height
            LabelPublisherName.Location = New Point(LabelName.Left, LabelName.Top + LabelName.Height)
        Else
            LabelPublisherName.Visible = False
        End If

        Me.Size = New Size(Me.Width, PromptSizeIncrement1)
        PanelResults.Size = Size

        'Set control locations
        LabelDetectionType.Location = New Point(PictureBoxIcon.Left + PictureBoxIcon.Width + 1, CInt(PictureBoxIcon.Top + PictureBoxIcon.Height / 2 - LabelDetectionType.Height / 2))

        labelVTScore.Location = New Point(LabelDetectionType.Left, LabelDetectionType.Top + LabelDetectionType.Height)

        LabelName.Location = New Point(labelVTScore.Left, labelVTScore.Top + labelVTScore.Height)

        LabelPublisherName.Location = New Point(LabelName.Left, LabelName.Top + LabelName.Height)

        ' The close button sits 25 pixels in from the right edge, and LabelX5 is right-aligned
        ' against it. Higher DPI tiers lift the label by 3, 2 or 1 pixels, so a DpiScale of 1.3
        ' gives a top offset of -2.
        ButtonX2.Location = New Point(Me.Width - 25, 5)
        LabelX5.Height = ButtonX2.Height

        If AppState.DpiScale >= 1.5 Then
            LabelX5.Location = New Point(ButtonX2.Left - LabelX5.Width + 1, ButtonX2.Top - 3)
        ElseIf AppState.DpiScale >= 1.25 Then
            LabelX5.Location = New Point(ButtonX2.Left - LabelX5.Width + 1, ButtonX2.Top - 2)
        ElseIf AppState.DpiScale < 1.25 Then
            LabelX5.Location = New Point(ButtonX2.Left - LabelX5.Width + 1, ButtonX2.Top - 1)
        End If

        Dim WorkingArea As Rectangle = Screen.GetWorkingArea(New Point(0, 0))
        Me.Location = New Point(Left, WorkingArea.Height - Me.Height)

        Me.Refresh()

    End Sub

    ''' <summary>
    ''' Opacity starts at 0 so the prompt is not seen while it is being positioned. The auto-allow
    ''' case returns before any layout happens.
    ''' </summary>
    Private Sub PlaceUserPrompt()
        Opacity = 0

        If _promptMode = 0 AndAlso (_autoAllow And _scanMode = VSMode.ScanAllow) Then
            AllowProcess()
            Return
        End If

        ResetPrompt()
        _Main.HideProgressBar()

        Dim workingArea As Rectangle = Screen.GetWorkingArea(New Point(0, 0))

        ' This branch is taken when the main form's bottom and right edges both reach into the
        ' bottom-right zone. Prompts are then lined up leftward from the main form, level with its
        ' bottom edge. Otherwise they line up leftward from the working area's right edge, at the
        ' screen bottom.
        If (AppState.MainFormTop + _Main.Height > workingArea.Height - _Main.Height) And (AppState.MainFormLeft + _Main.Width > workingArea.Width - Me.Width) Then
            If _Main.RecentBlockedProcesses.Count = 1 Then
                AppState.NextPromptLeft = AppState.MainFormLeft - Me.Width
                If AppState.NextPromptLeft < 1 Then
                    AppState.NextPromptLeft = AppState.MainFormLeft - Me.Width
                End If
                Me.Location = New Point(AppState.NextPromptLeft, AppState.MainFormTop + _Main.Height - Me.Height)
            Else
                AppState.NextPromptLeft = AppState.NextPromptLeft - Me.Width
                If AppState.NextPromptLeft < 1 Then
                    AppState.NextPromptLeft = AppState.MainFormLeft - Me.Width
                End If
                Me.Location = New Point(AppState.NextPromptLeft, AppState.MainFormTop + _Main.Height - Me.Height)
            End If
        Else

            ' With exactly one recent blocked process, the row restarts at the anchor. Each later
            ' prompt moves one form width further left and wraps back once the result drops below
            ' 1. For example, with a width of 1920 and a form width of 300, the lefts run 1620,
            ' 1320, …, 120, and the next one wraps back to 1620.
            If _Main.RecentBlockedProcesses.Count = 1 Then
                AppState.NextPromptLeft = workingArea.Width - Me.Width
                If AppState.NextPromptLeft < 1 Then
                    AppState.NextPromptLeft = workingArea.Width - Me.Width
                End If
                Me.Location = New Point(AppState.NextPromptLeft, workingArea.Height - Me.Height)
            Else
                AppState.NextPromptLeft = AppState.NextPromptLeft - Me.Width
                If AppState.NextPromptLeft < 1 Then
                    AppState.NextPromptLeft = workingArea.Width - Me.Width
                End If
                Me.Location = New Point(AppState.NextPromptLeft, workingArea.Height - Me.Height)
            End If
        End If
        ' A 550x350 size means the message layout is in use, so the compact prompt stays hidden.
        ' With the timer off, the countdown is a third of DefaultTimeout, rounded by CInt: 30
        ' gives 10, and 10 gives 3.
        If AppState.PromptTimerEnabled Then
            _countdown = AppState.PromptTimeout
            If Size <> New Size(550, 350) Then
                Me.Visible = True
                PanelResults.Visible = True
                Me.Refresh()
                Opacity = 1
                MiniPromptIsShown = True
            Else
                Me.Visible = False
            End If
        Else
            Me.Visible = False
            _countdown = CInt(AppState.DefaultTimeout / 3)
        End If

    End Sub

    ''' <summary>
    ''' When offline, both labels get the same resource text and the compact layout is used;
    ''' signature icons are not set.
    ''' </summary>
    Private Sub DisplayVTResults()

        If AppState.ScanOffline Then
            labelVTScore.Text = TextResources.GetText("", 3)
            LabelName.Text = TextResources.GetText("", 3)
            DisplayResults()
            Return
        End If

        ' The signed or unsigned icon is only shown when _promptMode is 0.
        If _promptMode = 0 Then
            If _isSigned Then
                PictureBoxSigned.Visible = True
            Else
                PictureBoxUnsigned.Visible = True
            End If
        End If

        ' The detection label text is compared against resource strings in order, and the first
        ' match sets the icon, title and message for the message layout. Text that matches none of
        ' them goes to ShowUserPrompt.
        If LabelDetectionType.Text = TextResources.GetText("", 4) Then
            pxMsg.BackgroundImage = CType(AppImages.PromptIcon, Image)
            LabelTitle.Text = TextResources.GetText("", 7)
            LabelMessage.Text = TextResources.GetText("", 7)
            ShowUserPromptWithoutVTResults()
        ElseIf LabelDetectionType.Text = TextResources.GetText("", 3) Then
            pxMsg.BackgroundImage = CType(AppImages.PromptIcon, Image)
            LabelTitle.Text = TextResources.GetText("", 2)
            LabelMessage.Text = TextResources.GetText("", 1)
            ShowUserPromptWithoutVTResults()
        ElseIf LabelDetectionType.Text = TextResources.GetText("", 4) Then
            pxMsg.BackgroundImage = CType(AppImages.PromptIcon, Image)
            LabelTitle.Text = TextResources.GetText("", 3)
            LabelMessage.Text = TextResources.GetText("", 6)
            ButtonAllow.Visible = True
            ShowUserPromptWithoutVTResults()
        ElseIf LabelDetectionType.Text = TextResources.GetText("", 7) Then
            pxMsg.BackgroundImage = CType(AppImages.PromptIcon, Image)
            LabelTitle.Text = TextResources.GetText("", 6)
            LabelMessage.Text = TextResources.GetText("", 0)
            ShowUserPromptWithoutVTResults()
        Else
            ShowUserPrompt()
        End If

    End Sub


    ''' <summary>
    ''' The form is hidden and made transparent before checking for auto-allow, so an auto-allowed
    ''' process never flashes a prompt.
    ''' </summary>
    Public Sub ShowUserPromptWithoutVTResults()

        Try
            Me.Visible = False

            Opacity = 0

            If _promptMode = 0 AndAlso (_autoAllow And _scanMode = VSMode.ScanAllow) Then

                AllowProcess()

                Return
            End If

            _Main.StopBlinkTimer()
            _Main.HideProgressBar()
            ' PlaceUserPrompt checks for this exact size to recognise the message layout.
            Me.Size = New Size(550, 350)

            Dim workingArea As Rectangle = Screen.GetWorkingArea(New Point(0, 0))
            Dim promptLeft As Integer = workingArea.Width - Me.Width
            Dim promptTop As Integer = workingArea.Height - Me.Height
            Me.Location = New Point(promptLeft, promptTop)

            ' If the path starts with one resource string, every occurrence of another resource
            ' string is removed from it.
            If newProcess.ProcessPath.StartsWith(TextResources.GetText("", 3)) Then
                newProcess.ProcessPath = newProcess.ProcessPath.Replace(TextResources.GetText("", 0), "")
            End If

            _countdown = AppState.PromptTimeout

            'Set timer label
            If _allowOnTimeout Then
                LabelX7.Text = TextResources.GetText("", 5) & _countdown
            Else
                LabelX7.Text = TextResources.GetText("", 8) & _countdown
            End If

            ' The label width is read before the label is moved, and is then used to right-align
            ' it against ButtonX1 with the same DPI offsets as DisplayResults.
            _timerLabelWidth = LabelX7.Width
            ButtonX1.Location = New Point(pxMsg.Width - 25, 5)
            LabelX7.Height = ButtonX1.Height

            If AppState.DpiScale >= 1.5 Then
                LabelX7.Location = New Point(ButtonX1.Left - _timerLabelWidth + 1, ButtonX1.Top - 3)
            ElseIf AppState.DpiScale >= 1.25 Then
                LabelX7.Location = New Point(ButtonX1.Left - _timerLabelWidth + 1, ButtonX1.Top - 2)
            ElseIf AppState.DpiScale < 1.25 Then
                LabelX7.Location = New Point(ButtonX1.Left - _timerLabelWidth + 1, ButtonX1.Top - 1)
            End If

            Me.Visible = True
            PanelResults.Visible = False
            pxMsg.Visible = True
            ' Refresh and DoEvents let pending paint work run before opacity is raised to 1.
            Me.Refresh()
            Application.DoEvents()
            Opacity = 1

        Catch ex As Exception
            ' Exceptions are only logged with their message and stack trace, so the form can be
            ' left hidden or transparent.
            DeveloperLog.LogError(TextResources.GetText("", 2) & ex.Message & TextResources.GetText("", 5) & ex.StackTrace)

        End Try

    End Sub

End Class
