' Checks a detected process's executable against VirusTotal and lays out the user prompt that
' reports the outcome. ScanWithVirusTotal is the entry point: it runs on the calling thread,
' starts VTThread for a lookup while the daily quota allows, and blocks on resetEvent until the
' worker signals. The worker ScanWithVtThread fills the shared fields vtReport, hasVtReport,
' totalScansCount, makesFalsePositive and falsePositivePercentage. DisplayVirusTotalResults later
' turns engine results into label text and icons from those same fields.
' ShowResultsOnUserPromptWindow sizes and positions the compact prompt according to the DPI
' setting.
Imports BrasaVik.JsonModules
Imports System.IO
Imports System.Threading

Partial Public Class UserPrompt
    Inherits System.Windows.Forms.Form

    Private VTThread As Thread
    ''' <summary>
    ''' Set by the worker on both its success and exception paths, so the UI thread waiting in
    ''' ScanWithVirusTotal is always released.
    ''' </summary>
    Private resetEvent As ManualResetEvent
    Private isNewProcess As Boolean
    ''' <summary>
    ''' Gets one entry per detecting engine in DisplayVirusTotalResults, so it must already exist
    ''' before that method runs.
    ''' </summary>
    Private scansCollection As List(Of String)
    Private detectedCount As Integer
    ''' <summary>
    ''' Increased by one per engine in the report; it is added to, not reset, by the worker.
    ''' </summary>
    Private totalScansCount As Integer
    ''' <summary>
    ''' Assigned only when the lookup returns response code 1, together with hasVtReport = True.
    ''' </summary>
    Private vtReport As Report
    Private hasVtReport As Boolean
    Private makesFalsePositive As Boolean
    Private falsePositivePercentage As Integer
    Private isTrustedFile As Boolean
    Private isInstallerControl As Boolean

    ''' <summary>
    ''' Returns False for a missing path; otherwise opens a read stream and lets
    ''' Detector.IsInstaller inspect it. The Using block closes the stream even if the detector
    ''' throws.
    ''' </summary>
    Friend Shared Function IsInstallerFile(ByVal filePath As String) As Boolean
        If Not File.Exists(filePath) Then
            Return False
        Else
            Dim isInstaller = False
            Using fs = File.OpenRead(filePath)
                isInstaller = Detector.IsInstaller(fs)
            End Using
            Return isInstaller
        End If
    End Function

    Public Sub ScanWithVirusTotal()
        Try
            DetectedpathLbl.Text = newProcess.ProcessPath.Replace(localstrings._5, localstrings._0)

            ' Not binds only to the setting, so this applies when Program Files filtering is off
            ' and the process lives under Program Files; And evaluates both sides.
            If Not Global.BrasaVik.My.Settings.FilterProgramFilesProcesses And newProcess.IsProgramFilesProcess = True Then
                OpenFilePathLocationToolStripButton.Visible = True
                RunAsAdminToolStripButton.Visible = True
                VTResultsLbl.Text = localstrings._3
                PercentageLabel.Text = localstrings._6
            End If
            If Not Global.BrasaVik.My.Settings.FilterWhitelistedProcesses And newProcess.ProcessPath.StartsWith(Globals.strWinDir) Then
                OpenFilePathLocationToolStripButton.Visible = True
                RunAsAdminToolStripButton.Visible = True
                VTResultsLbl.Text = localstrings._3
                PercentageLabel.Text = localstrings._2
            End If

            ' A file that has vanished since detection cannot be scanned, so the prompt is
            ' cancelled instead (see the Else branch).
            If File.Exists(newProcess.ProcessPath) Then
                If isInstallerControl = True Then

                    ' Installer files never go to VirusTotal. They get either threat labels or the
                    ' history-style prompt.
                    If Global.BrasaVik.My.Settings.UseVT And Not isNewProcess Then
                        LblThreatLevel.Text = localstrings._4
                        LblThreatConfidence.Text = localstrings._2
                        ProcessNameLbl.Text = newProcess.ProcessName.ToUpper()
                        ShowUserPromptWithoutVTResults()
                    Else
                        PictureBox1.BackgroundImage = My.Resources.History
                        VTResultsLbl.Text = localstrings._7
                        PercentageLabel.Text = localstrings._8
                        If detectedCount = 0 Then
                            If isTrustedFile Then
                                TrustedPictureBox.Visible = True
                            Else
                                OpenFilePathLocationToolStripButton.Visible = True
                            End If
                        End If
                        ShowUserPromptWithoutVTResults()
                    End If

                Else
                    ' Online lookups are capped at five per day through UsesTotalToday, which the
                    ' worker increments. The sixth call in a day falls through to the offline
                    ' branches.
                    If Global.BrasaVik.My.Settings.UsesTotalToday < 5 Then
                        ' VTThread must be a fresh, unstarted thread here, and resetEvent must
                        ' exist. Starting a thread twice throws, and that exception ends up in the
                        ' Catch below.
                        VTThread.IsBackground = True
                        VTThread.Priority = ThreadPriority.Highest
                        VTThread.Start()
                        ' Blocks this thread until ScanWithVtThread sets the event, so
                        ' ShowVirusTotalResults reads the worker's fields only after they are
                        ' written.
                        resetEvent.WaitOne()
                        ShowVirusTotalResults()
                    ElseIf Global.BrasaVik.My.Settings.UseVT And Not isNewProcess Then
                        LblThreatLevel.Text = localstrings._6
                        LblThreatConfidence.Text = localstrings._4
                        ProcessNameLbl.Text = newProcess.ProcessName.ToUpper()
                        ShowUserPromptWithoutVTResults()
                    Else
                        PictureBox1.BackgroundImage = My.Resources.History
                        VTResultsLbl.Text = localstrings._1
                        PercentageLabel.Text = localstrings._8
                        If detectedCount = 0 Then
                            If isTrustedFile Then
                                TrustedPictureBox.Visible = True
                            Else
                                OpenFilePathLocationToolStripButton.Visible = True
                            End If
                        End If
                        ShowUserPromptWithoutVTResults()
                    End If
                End If
            Else
                ' -1 records that no choice was made before the prompt closes with Cancel.
                Global.BrasaVik.My.Settings.PromptSelection = -1
                Me.DialogResult = DialogResult.Cancel
                CloseUserPrompt()
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed, leaving the prompt in whatever state it reached.
            DeveloperLog.LogError(localstrings._5 & ex.Message & localstrings._0 & ex.StackTrace)
        End Try
    End Sub

    Private Sub ScanWithVtThread()
        Try
            Dim vtc As New VirusTotalScanner
            Dim lastReport As Report
            ' Counted before the request, so failed lookups still use up one of the daily five.
            Global.BrasaVik.My.Settings.UsesTotalToday = Global.BrasaVik.My.Settings.UsesTotalToday + 1
            ' The lookup is by file hash. A False result leaves hasVtReport False and skips to the
            ' signal.
            If vtc.GetReport(localstrings._5, newProcess.ProcessHash) Then
                Console.WriteLine(localstrings._7 & newProcess.ProcessPath)
                If vtc.GetLastReport IsNot Nothing Then
                    lastReport = vtc.GetLastReport
                    Select Case lastReport.ResponseCode
                        ' Code 0 means no report exists for the hash, so the file itself is
                        ' uploaded. A failed upload clears hasVtReport, and a successful one
                        ' leaves it unchanged.
                        Case 0
                            If File.Exists(newProcess.ProcessPath) Then
                                If vtc.ScanFile(localstrings._3, newProcess.ProcessPath) = False _
                                    Then hasVtReport = False
                            End If
                        Case 1
                            vtReport = lastReport
                            hasVtReport = True
                            For Each engine In vtReport.Scans
                                totalScansCount = totalScansCount + 1
                            Next
                            ' Fewer than four false-positive engines mark the result as a likely
                            ' false positive. Exit Select then skips the Clear below, so the list
                            ' is kept.
                            If vtc.falsePositive = True And vtc.falsePositivesList.Count < 4 Then
                                makesFalsePositive = True
                                If vtc.falsePositivesList.Count > 0 Then
                                    ' Worked example: 2 flagged engines out of 60 scans gives (1 -
                                    ' 2/60) * 100 = 96.67, which CInt rounds to 97.
                                    falsePositivePercentage = CInt((1 - (vtc.falsePositivesList.Count / totalScansCount)) * 100)
                                End If
                                Exit Select
                            End If
                            vtc.falsePositivesList.Clear()
                    End Select
                Else
                    hasVtReport = False
                End If
            Else
                hasVtReport = False
            End If
            resetEvent.Set()
        Catch ex As Exception
            DeveloperLog.LogError(localstrings._3 & ex.Message & localstrings._8 & ex.StackTrace)
            resetEvent.Set()
        End Try
    End Sub

    Private Sub DisplayVirusTotalResults(ByVal process As ProcessItem, ByVal resultsList As List(Of ScanEngine))
        Try
            ' Replaces the shared newProcess that ScanWithVirusTotal and the worker read.
            newProcess = process
            resulstTxt.AutoSize = False
            resulstTxt.Height = 18
            resulstTxt2.AutoSize = False
            resulstTxt2.Height = 18
            resulstTxt3.AutoSize = False
            resulstTxt3.Height = 18
            resulstTxt4.AutoSize = False
            resulstTxt4.Height = 18
            ' Counts detecting engines. Only the first four results land in the four text boxes,
            ' but the count continues past four.
            Dim intTextBox As Integer = 0
            For Each engine In resultsList
                If engine.Detected = True Then
                    scansCollection.Add(engine.Result)
                    If intTextBox = 0 Then
                        resulstTxt.Text = resulstTxt.Text & engine.Result
                    End If
                    If intTextBox = 1 Then
                        resulstTxt2.Text = resulstTxt2.Text & engine.Result
                    End If
                    If intTextBox = 2 Then
                        resulstTxt3.Text = resulstTxt3.Text & engine.Result
                    End If
                    If intTextBox = 3 Then
                        resulstTxt4.Text = resulstTxt4.Text & engine.Result
                    End If
                    intTextBox = intTextBox + 1
                End If
            Next engine
            ' Example: 6 detecting engines fill four boxes and set detectedCount to 6.
            detectedCount = intTextBox
            ' Incremented once per call regardless of how many engines detected, then mirrored
            ' into VSSettings.
            Global.BrasaVik.My.Settings.UsesTotalDetected = Global.BrasaVik.My.Settings.UsesTotalDetected + 1
            VSSettings.IntegerItem(localstrings._7) = Global.BrasaVik.My.Settings.UsesTotalDetected
            ' A zero percentage means no false-positive estimate was computed, so the normal
            ' history view is shown. Otherwise the warning view shows the percentage.
            If falsePositivePercentage = 0 Then
                PictureBox1.BackgroundImage = My.Resources.History
                VTResultsLbl.Text = localstrings._2 & detectedCount & localstrings._0 & totalScansCount & localstrings._6
                RunAsAdminToolStripButton.Visible = True
                LocationPictureBox.Visible = True
                ' In self-learn mode only the learn icon appears. Otherwise the open-location
                ' button is swapped for the submit button.
                If Global.BrasaVik.My.Settings.SelfLearnMode = True Then
                    LearnModePictureBox.Visible = True
                Else
                    OpenFilePathLocationToolStripButton.Visible = False
                    SubmitFileToolStripButton.Visible = True
                End If
                PercentageLabel.Visible = False
                resulstTxt.Visible = True
                resulstTxt2.Visible = True
                resulstTxt3.Visible = True
                resulstTxt4.Visible = True
                ' With more than three detections the fourth box is hidden and MoreResultsLbl
                ' takes its place. With three or fewer, MoreResultsLbl is hidden.
                If intTextBox > 3 Then
                    MoreResultsLbl.Visible = True
                    resulstTxt4.Visible = False
                Else
                    If intTextBox = 3 Then
                        MoreResultsLbl.Visible = False
                    Else
                        MoreResultsLbl.Visible = False
                    End If
                End If
            Else
                PictureBox1.BackgroundImage = My.Resources.Warning
                VTResultsLbl.Text = localstrings._8 & detectedCount & localstrings._7 & totalScansCount & localstrings._6
                PercentageLabel.Text = "(" & falsePositivePercentage & localstrings._0
                ' The setting is compared with a string from localstrings, relying on VB implicit
                ' conversion.
                If Global.BrasaVik.My.Settings.SuspiciousThreshold >= localstrings._4 Then
                    SuspiciousFilePictureBox.Visible = True
                End If
                OpenFilePathLocationToolStripButton.Visible = True
                LearnModePictureBox.Visible = False
                SubmitFileToolStripButton.Visible = False
            End If
        Catch ex As Exception
            DeveloperLog.LogError("Error at DisplayVirusTotalResults " & ex.Message & vbCrLf & ex.StackTrace)
        End Try
    End Sub

    Private Sub ShowResultsOnUserPromptWindow()
        Dim User_prompt_width As Integer
        Dim User_prompt_height As Integer
        ' The form width steps with DPI: 1.5 or more gives 517, at least 1.25 gives 435, and
        ' anything lower gives 366.
        If Global.BrasaVik.My.Settings.DPI >= 1.5 Then
            User_prompt_width = 517
        ElseIf Global.BrasaVik.My.Settings.DPI >= 1.25 Then
            User_prompt_width = 435
        ElseIf Global.BrasaVik.My.Settings.DPI < 1.25 Then
            User_prompt_width = 366
        End If
        ' Keeps the name label 11 px inside the right edge, while height 0 leaves it unbounded so
        ' long names wrap. Example: width 435 and left 60 give a maximum width of 364.
        ProcessNameLbl.MaximumSize = New Size(User_prompt_width - ProcessNameLbl.Left - 11, 0)
        ' The height is the sum of the three stacked labels plus 20 px of padding; the description
        ' is added below only when it is shown.
        User_prompt_height = LblThreatLevel.Height + LblThreatConfidence.Height + ProcessNameLbl.Height + 20
        ' A description equal to localstrings._2 is treated as absent, so it is hidden and adds no
        ' height.
        If DescriptionLbl.Text = localstrings._2 Then
            DescriptionLbl.Visible = False
        Else
            User_prompt_height = User_prompt_height + DescriptionLbl.Height
            DescriptionLbl.Location = New Point(ProcessNameLbl.Left, ProcessNameLbl.Top + ProcessNameLbl.Height)
        End If
        Size = New Size(User_prompt_width, User_prompt_height)
        MainPanel.Size = Size
        ' Centres the threat label vertically on the icon. Example: icon top 10, height 40 and
        ' label height 16 give 10 + 20 - 8 = 22.
        LblThreatLevel.Location = New Point(IconPictureBox.Left + IconPictureBox.Width + 1, CInt((IconPictureBox.Top + IconPictureBox.Height / 2) - LblThreatLevel.Height / 2))
        LblThreatConfidence.Location = New Point(LblThreatLevel.Left, LblThreatLevel.Top + LblThreatLevel.Height)
        ProcessNameLbl.Location = New Point(LblThreatConfidence.Left, LblThreatConfidence.Top + LblThreatConfidence.Height)
        DescriptionLbl.Location = New Point(ProcessNameLbl.Left, ProcessNameLbl.Top + ProcessNameLbl.Height)
        ' The OK button sits 25 px in from the right edge and 5 px from the top.
        OKBtn.Location = New Point(User_prompt_width - 25, 5)
        SysMenuLbl.Height = OKBtn.Height

        ' The system-menu label butts against the OK button's left side and is raised 3, 2 or 1 px
        ' as DPI falls.
        If Global.BrasaVik.My.Settings.DPI >= 1.5 Then
            SysMenuLbl.Location = New Point(OKBtn.Left - SysMenuLbl.Width + 1, OKBtn.Top - 3)
        ElseIf Global.BrasaVik.My.Settings.DPI >= 1.25 Then
            SysMenuLbl.Location = New Point(OKBtn.Left - SysMenuLbl.Width + 1, OKBtn.Top - 2)
        ElseIf Global.BrasaVik.My.Settings.DPI < 1.25 Then
            SysMenuLbl.Location = New Point(OKBtn.Left - SysMenuLbl.Width + 1, OKBtn.Top - 1)
        End If

        ' Repaints immediately so the new size and positions show before any further blocking
        ' work.
        Me.Refresh()
    End Sub

End Class
