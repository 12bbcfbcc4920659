' Builds and shows the prompt that asks the user whether to allow or deny a newly seen process,
' then wires its buttons and confirm controls to the allow and block actions. ShowUserPrompt reads
' the form's fields, the shared newProcess and scanResults objects and Settings to choose which
' buttons, labels and countdown text to show. The form is kept hidden and transparent while the
' controls are arranged, then revealed in one step. The fields must be set before ShowUserPrompt
' is called, because it only reads them.
Imports System.Security.Cryptography
Imports Microsoft.Win32

Partial Public Class UserPrompt
    Inherits System.Windows.Forms.Form

    Private abilitiesDisabled As Boolean
    Private mode As VSMode
    ''' <summary>
    ''' Running tallies of the user's answers; userAllowedCount being zero enables the automatic
    ''' allow at the start of ShowUserPrompt, and both feed the "out of" status text.
    ''' </summary>
    Private userDeniedCount, userAllowedCount As Integer
    Private withFileWhitelist As Boolean
    Private withoutLimit As Boolean
    ''' <summary>
    ''' When True, Block is the only action button offered, and the confirm dialogs block instead of
    ''' allow.
    ''' </summary>
    Private withSimilarityMatch As Boolean
    ''' <summary>
    ''' Seconds shown in the countdown label; ShowUserPrompt resets it from Settings.Timeout.
    ''' </summary>
    Private timeLeft As Integer
    Private isZeroDay As Boolean
    ''' <summary>
    ''' Width of SecondsLeftLabel, used to right-align that label against the close button.
    ''' </summary>
    Private lineDraw As Integer
    ''' <summary>
    ''' When not Nothing, the publisher label is recoloured and shows the signer's subject name;
    ''' when Nothing it keeps its designer text.
    ''' </summary>
    Private autoAnswer As String

    Public Sub ShowUserPrompt()

        Try
            ' Hidden and fully transparent so the control changes below are never seen
            ' half-finished.
            Me.Visible = False

            Me.Opacity = 0
            ' With no allows yet, a whitelisted file in ScanAllow mode is allowed at once and no
            ' prompt appears.
            If userAllowedCount = 0 Then
                If withFileWhitelist And mode = VSMode.ScanAllow Then
                    AllowProcess()
                    Exit Sub
                End If
            End If

            _Main.StopBlinkTimer()
            _Main.HideProgressBar()
            Me.Size = New Size(550, 350)
            ' Pins the form to the bottom-right of the working area of the screen holding point
            ' (0,0): a 1920x1040 area and a 550x350 form give location (1370, 690).
            Dim workingArea As Rectangle = Windows.Forms.Screen.GetWorkingArea(New Point(0, 0))
            Dim xAxis As Integer = workingArea.Width - Width
            Dim yAxis As Integer = workingArea.Height - Height
            Me.Location = New Point(xAxis, yAxis)
            PlaceUserPrompt()


            ' Removes the Win32 long-path prefix, so "\\?\C:\app.exe" becomes "C:\app.exe";
            ' Replace drops every occurrence, not just the leading one.
            If newProcess.ProcessPath.StartsWith("\\?\") Then
                newProcess.ProcessPath = newProcess.ProcessPath.Replace("\\?\", "")
            End If

            If Settings.IsExperimental Then

                ' Or is not short-circuiting, so IsScript and IsInstaller are both evaluated;
                ' AndAlso skips the scan check only when the left side is False.
                If (Not Settings.TrustedPromptEnabled Or ProcessHelper.IsScript(newProcess) Or ProcessHelper.IsInstaller(newProcess)) AndAlso Not scanResults.AreTherePositivesWithoutScanFailed() Then

                    TrustedPublisherLabel.Visible = True
                    If autoAnswer Is Nothing Then

                    Else
                        TrustedPublisherLabel.ForeColor = ColorTranslator.FromHtml("#D5A80B")
                        TrustedPublisherLabel.Text = "Trusted " + Utilities.GetDigitalSignatureSubjectName(newProcess.ProcessPath) + ""
                    End If

                    If withSimilarityMatch Then
                        BlockButton.Visible = True
                        StatusLabel.Text = "" & userDeniedCount & ""
                        DetailLabel.Text = ""
                    Else
                        AllowButton.Visible = True
                        DenyButton.Visible = True
                        StatusLabel.Text = "" & userDeniedCount & ""
                        If newProcess.ProcessPath.EndsWith("") And Settings.OSVersion >= "" Then
                            WarningIcon.Visible = True
                            DetailLabel.Text = ""
                        Else
                            DetailLabel.Text = ""
                        End If
                    End If

                    ProcessNameLabel.Text = newProcess.ProcessPath.Replace("Path: ", "File: ")

                End If

            Else

                ' With abilities disabled, the labels and buttons are left as they are.
                If abilitiesDisabled = True Then

                Else

                    TrustedPublisherLabel.Visible = True

                    If autoAnswer Is Nothing Then

                    Else
                        TrustedPublisherLabel.ForeColor = ColorTranslator.FromHtml("#FFD800")
                        TrustedPublisherLabel.Text = "Trusted " + Utilities.GetDigitalSignatureSubjectName(newProcess.ProcessPath) + ""
                    End If

                    If withSimilarityMatch Then
                        BlockButton.Visible = True
                        StatusLabel.Text = ""
                        DetailLabel.Text = ""
                    Else
                        AllowButton.Visible = True
                        DenyButton.Visible = True
                        StatusLabel.Text = ""
                        If newProcess.ProcessPath.EndsWith("") And Settings.OSVersion >= "" Then
                            WarningIcon.Visible = True
                            DetailLabel.Text = ""
                        Else
                            DetailLabel.Text = ""
                        End If
                    End If

                    ProcessNameLabel.Text = newProcess.ProcessPath.Replace("File: \\?\", "Path: ")
                End If
            End If

            timeLeft = Settings.Timeout

            ' Countdown text and whitelist handling apply only outside simple mode, with abilities
            ' enabled and outside experimental mode.
            If Not Settings.SimpleMode And Not abilitiesDisabled And Not Settings.IsExperimental Then

                If Not withoutLimit Then

                    TimerCountdown.Visible = True
                    TimerCountdown.BringToFront()

                ElseIf withFileWhitelist Then

                    If scanResults.AreTherePositivesWithoutScanFailed() Then

                        ' Allowed 3 and denied 1 reads "3 out of 4 Allowed".
                        StatusLabel.Text = "" & userAllowedCount & " out of " & (userAllowedCount + userDeniedCount) & " Allowed"

                        WarningIcon.Visible = False

                        If Settings.IsZerodayTag Then
                            ZeroDayTagLabel.Visible = True
                        Else
                            ' Without the zero-day tag, a file with positive results loses its
                            ' Allow button and shows the scan results label.
                            AllowButton.Visible = False
                            ScanResultsLabel.Visible = True
                        End If

                    Else

                        StatusLabel.Text = "" & timeLeft & " seconds before denial"

                    End If

                End If

            End If

            If isZeroDay Then
                SecondsLeftLabel.Text = "ZERO-DAY THREAT | Seconds Left: " & timeLeft
            Else
                SecondsLeftLabel.Text = "Seconds Left: " & timeLeft
            End If
            ' The label's right edge sits one pixel inside the close button's left: left 500 and
            ' width 120 give x = 381.
            lineDraw = SecondsLeftLabel.Width
            CloseXButton.Location = New Point(HeaderPanel.Width - 25, 5)
            SecondsLeftLabel.Height = CloseXButton.Height

            ' Higher DPI scales lift the label further: 3 px at 1.5 and above, 2 px from 1.25, 1
            ' px below 1.25.
            If Settings.DpiScale >= 1.5 Then
                SecondsLeftLabel.Location = New Point(CloseXButton.Left - lineDraw + 1, CloseXButton.Top - 3)
            ElseIf Settings.DpiScale >= 1.25 Then
                SecondsLeftLabel.Location = New Point(CloseXButton.Left - lineDraw + 1, CloseXButton.Top - 2)
            ElseIf Settings.DpiScale < 1.25 Then
                SecondsLeftLabel.Location = New Point(CloseXButton.Left - lineDraw + 1, CloseXButton.Top - 1)
            End If


            Me.Visible = True

            Me.LinkLabel1.Visible = False


            HeaderPanel.Visible = True

            ' Refresh and DoEvents paint the new layout before opacity returns to 1, so the prompt
            ' appears fully drawn.
            Me.Refresh()
            Application.DoEvents()

            Me.Opacity = 1

        Catch ex As Exception
            ' Errors are logged and swallowed, so a failure partway can leave the form hidden or
            ' transparent.
            DeveloperLog.LogError("Error running User_Prompt.ShowUserPrompt: " + ex.Message + "" + ex.StackTrace)
        End Try

    End Sub

    Private Sub AllowButton_Click(sender As Object, e As EventArgs)
        AllowProcess()
    End Sub

    ''' <summary>
    ''' Runs the Block button's handler with no sender, so blocking has one code path.
    ''' </summary>
    Private Sub BlockProcess()
        BlockButton_Click(Nothing, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Asks for confirmation first; No does nothing, Yes blocks when withSimilarityMatch is set and
    ''' allows otherwise.
    ''' </summary>
    Private Sub ConfirmButton_Click(sender As Object, e As EventArgs)
        If MessageBox.Show("", "", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
            If withSimilarityMatch Then
                BlockProcess()
            Else
                AllowProcess()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same confirm-then-act rule as ConfirmButton_Click, reached from the link instead of the
    ''' button.
    ''' </summary>
    Private Sub ConfirmLink_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        If MessageBox.Show("", "", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
            If withSimilarityMatch Then
                BlockProcess()
            Else
                AllowProcess()
            End If
        End If
    End Sub

End Class
