Partial Public Class UserPrompt
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label4 As Label
    Dim WorkerThread As New System.Threading.Thread(AddressOf BackgroundWork)
    Dim PauseEvent As New System.Threading.ManualResetEvent(False) 'Used for setting the current thread to sleep/pause
    Public allows As Boolean = False 'Will let VSMain know if the program should resume executing or exit... ex. if user clicks yes allows is true
    Dim dropped As Boolean = False 'If user dropped a file onto the shield aka executable image file (jpg, txt file, dll, etc.)
    Dim _ETW As List(Of String) = New List(Of String)
    Dim FunctionID As Integer = 0
    Dim FunctionCalled As Integer = 0
    Dim IsFirstRun As Boolean = False
    Dim IsFirstScan As Boolean = False
    Dim IsMissing As Boolean = False
    Dim TooBigToScan As Boolean = False
    Dim BufferLimit As Integer = 104857600 'Default 100MB

    Dim tmrCountdown As System.Threading.Timer 'TIMER IS USED
    Dim seconds As Integer = Config.CountdownSeconds
    Dim userAllows As Boolean = False
    Dim IsCountingDown As Boolean = False
    Dim SecondsLeft As Integer = 0

    Dim VerifyDigitalSignature As String 'Will let us know whether the file has a valid digital signature 
    Public MiniPromptIsShown As Boolean = False 'Will let us know whether the mini prompt is shown (otherwise GDI images will show behind the form)

    Public Sub New(_newProcess As ProcessItem, ByRef _allows As Boolean, ByVal _dropped As Boolean)
        InitializeComponent() 'Needed for the next statements to work (initialize components)
        JoinControls()

        newProcess = _newProcess 'Passed from Main
        allows = _allows 'Only used for triggering prompt with "Deny" button selected by default
        dropped = _dropped
        Config.PromptAllows = allows 'Only used for triggering prompt with "Deny" button selected by default

        VerifyDigitalSignature = Utilities.VerifyDigitalSignature(newProcess.ProcessPath)

        tmrCountdown = New System.Threading.Timer(New System.Threading.TimerCallback(AddressOf IsUserAllowing), Nothing, 1, 1000)
    End Sub

    Private Sub FormUserPrompt_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            ' Waits for a running countdown callback, which invokes onto this form's handle
            Using callbacksDone As New System.Threading.ManualResetEvent(False)
                If tmrCountdown.Dispose(callbacksDone) Then callbacksDone.WaitOne()
            End Using
            _Main.RecentBlockedProcesses.Remove(newProcess)
            _Main.HideProgressBar()
        Catch ex As Exception
            DeveloperLog.LogError("Error 5! (Form was shown... but not added to Recent Processes!) " + ex.Message + " @ " + ex.StackTrace)
        End Try
    End Sub

    Private Sub UpdateUI()
        Label10.Text = seconds

        If (FunctionID = 0) Then
            Label6.Text = "SCAN + " & seconds 'The (+) doubles as the scan results coming in
        ElseIf (userAllows) Then
            Label6.Text = "ALLOWED (" & seconds
        Else
            Label6.Text = "BLOCKED (" & seconds
        End If
    End Sub

    Private Sub CloseForm()
        If userAllows = True Then
            AllowProcess()
        End If
        tmrCountdown.Dispose()
        Me.Close()
    End Sub

    Private Sub IsUserAllowing(ByVal s As Object)
        ' The form is not shown yet
        If Not IsHandleCreated Then Return
        If Config.CountdownEnabled = True Then
            If IsCountingDown = True Then
                seconds = Config.CountdownSeconds
            Else
                seconds = seconds - 1
            End If

            If InvokeRequired Then
                BeginInvoke(New UpdateUserPromptFormDelegate(AddressOf UpdateUI)) 'Begin invoking the desired sub
            Else
                UpdateUI()
            End If

            If seconds = 0 Then
                If InvokeRequired Then
                    BeginInvoke(New CloseFormDelegate(AddressOf CloseForm)) 'Begin invoking the desired sub
                Else
                    Close()
                End If
            End If
        End If
    End Sub

    Private Sub UserPrompt_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Try
            Me.Visible = False

            '//////////////////////FORM LOCATION/////////////////////////
            'Get the screen metrics
            ' Location is where the form is.
            ' Width and Height are the form's dimensions.
            Dim Location As New Point(0, 0)
            Dim WorkingArea As Rectangle = Screen.GetWorkingArea(Location)

            ' Snap Me into the lower right corner.
            Dim new_X As Integer = WorkingArea.Width - Me.Width
            Dim new_Y As Integer = WorkingArea.Height - Me.Height

            ' Move the form into place.
            Me.Location = New Point(new_X, new_Y)
            '//////////////////////FORM LOCATION/////////////////////////

            CurrentMode = _Main.GetMode() 'Sets us to the current VS mode (smart, verbose, etc.)

            If Config.DpiScale >= 1.5 Then
                Label1.Font = New System.Drawing.Font("Consolas", 8.0!)
                LinkLabelMD5.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.2!, System.Drawing.FontStyle.Underline)
                LinkLabelVT.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.2!, System.Drawing.FontStyle.Underline)
                LinkLabelFA.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.2!, System.Drawing.FontStyle.Underline)
                Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.2!, System.Drawing.FontStyle.Underline)
            ElseIf Config.DpiScale >= 1.25 Then
                Label1.Font = New System.Drawing.Font("Arial", 9.0!)
                LinkLabelMD5.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Underline)
                LinkLabelVT.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Underline)
                LinkLabelFA.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Underline)
                Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 7.8!, System.Drawing.FontStyle.Underline)
            End If

            '//////////////// HIDE CODE TIMER /////////////////////
            If Not Config.CountdownEnabled Then Label10.Visible = False : Label6.Visible = False
            '//////////////// HIDE CODE TIMER /////////////////////

            If (newProcess.ProcessPath.StartsWith("UNC_C:")) Then
                newProcess.ProcessPath = newProcess.ProcessPath.Substring("UNC_".Length)
            End If

            If IsFileMissing(newProcess.ProcessPath) = True Then IsMissing = True
            If System.IO.File.Exists(newProcess.ProcessPath) Then 'Only check the size if the process was located on disk
                Dim myFile As System.IO.FileInfo 'FileLen({filePath}) will not work so we are using FileInfo
                myFile = My.Computer.FileSystem.GetFileInfo(newProcess.ProcessPath)
                If myFile.Length > BufferLimit Then TooBigToScan = True 'If file is bigger than limit don't even try and get an MD5 hash or scan with VT
            End If
            '/////// TRAY ICON IS USED FOR: DISABLING UAC, ENABLING AUTOSTART, ALLOWING NO VERIFY AND MAYBE MORE IN THE FUTURE ////////
            If newProcess.CommandLine.Contains("NoVerify") Then DialogResult = Windows.Forms.DialogResult.OK : CloseForm() : Exit Sub
            '/////// DO NOT SHOW LOGGER EXECUTABLE TO USER (TEMPORARY) ////////
            If newProcess.ProcessName = "VS_LOG" AndAlso (newProcess.ProcessHash = Nothing Or newProcess.ProcessHash = String.Empty) Then DialogResult = Windows.Forms.DialogResult.OK : CloseForm() : Exit Sub
            '//////////////////////////////// END ////////////////////////////////////////////////

            If dropped = True Then ScanWithVirusTotal() : Exit Sub
            Label3.Text = newProcess.ProcessName.ToUpper


            If newProcess.ProcessName = "Service" Or newProcess.ProcessName = "SVCHOST" Or newProcess.ProcessName = "SVC" Or newProcess.ProcessName = "SVC." Then
                Label9.Text = "Process already executed!"

                Label1.Text = newProcess.CommandLine
                Label2.Text = "Process"

                LinkLabelUserInfo.Visible = True

                If Config.VerboseMode = True Then 'Verbose
                    Label7.Text = "Publisher"
                    Label8.Text = "..."
                    Label3.Text = "UNKNOWN (Ignored)"

                    ShowVerboseUserPrompt()
                Else
                    ShowUserPromptWithoutVTResults()
                End If
            ElseIf newProcess.ProcessPath = "Unknown" Or newProcess.ProcessPath = "Unknown Process" Or newProcess.ProcessPath = "UNC:" Or newProcess.ProcessPath = "UNC" Or newProcess.ProcessPath = "UNC" Or newProcess.ProcessPath = "Unk" Or newProcess.ProcessPath = "Pending" Or newProcess.ProcessPath = "Pen" Or newProcess.ProcessPath = "Pend" Or newProcess.ProcessPath = "Paused" Or newProcess.ProcessPath = "Pa" Or newProcess.ProcessPath = "Running" Or
            newProcess.ProcessPath.StartsWith("Terminat") Or newProcess.ProcessPath.StartsWith("Crash") Or newProcess.ProcessPath = "Interup" Or newProcess.ProcessPath = "Err" Or newProcess.ProcessName = "Svc" Or newProcess.ProcessName = "Sys" Or newProcess.ProcessName = "Interrupted" Or newProcess.ProcessName = "Err" Then
                Label9.Text = "Busy System"

                Label1.Text = newProcess.ProcessPath.Replace("System32", "Sys32")
                Label2.Text = "Service"

                LinkLabelUserInfo.Visible = True

                If Config.VerboseMode = True Then 'Verbose
                    Label7.Text = "General"
                    Label8.Text = newProcess.ProcessName.ToUpper + "..."
                    Label3.Text = "TO BE REVIEWED (TBR)"
                    Label5.Text = "(Scanning...)"

                    ShowVerboseUserPrompt()
                Else
                    ShowUserPromptWithoutVTResults()
                End If
            ElseIf newProcess.ProcessName = "Ser" Or newProcess.ProcessName = "Servic" Or newProcess.ProcessName.EndsWith("Log") Then
                Label9.Text = "Service"

                Label1.Text = newProcess.ProcessPath.Replace("SVCHOST.EXE", "Svc")
                Label2.Text = "Service"

                LinkLabelUserInfo.Visible = True

                If Config.VerboseMode = True Then 'Verbose
                    Label7.Text = "General"
                    Label8.Text = "..."
                    Label3.Text = "TO BE REVIEWED (TBR)"
                End If

                If Config.AutoAllow = True Then 'We need this for when Auto-Allow setting is set to ON
                    ScanWithVirusTotal()
                Else
                    ShowUserPromptWithoutVTResults()
                End If
            Else
                If CurrentMode = VSMode.SmartOFF Or CurrentMode = VSMode.AlwaysOFF Then
                    If Engine.IsUnrecognized(newProcess) Then
                        ScanWithVirusTotal()
                    ElseIf Config.ScanRiskyLocations And Not newProcess.IsSystemProcess AndAlso (newProcess.ProcessPath.Contains(Engine.DownloadsPath) Or newProcess.ProcessPath.Contains(Engine.TempPath) Or newProcess.ProcessPath.Contains("")) Then
                        ScanWithVirusTotal()
                    End If
                Else
                    If Config.AutoAllow = True Then
                        ScanWithVirusTotal() 'We need this for when Auto-Allow setting is set to ON
                    ElseIf Config.AutoAllow = False Then
                        If Config.VerboseMode = True Then 'Verbose
                            ShowVerboseUserPrompt()
                        Else
                            ShowUserPrompt()
                        End If
                    End If
                End If
            End If

            Engine.AddUserLogItem(New UserLogItem(DateTime.Now, "", "", newProcess.ProcessName, newProcess.ProcessPath, newProcess.ProcessHash))
            DeveloperLog.LogInfo("Executing = " & newProcess.ProcessPath)
            Exit Sub
        Catch ex As Exception
            DeveloperLog.LogError("Error @ MyBase.Shown: " + ex.Message + " @ " + ex.StackTrace)
            If Not Visible Then CloseForm() ' No prompt was shown: no decision is left open
        End Try
    End Sub

    Private Sub FormFocusFix(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Shown
        TopMost = True 'Sets window focus to this form (if user has focused another VS window this brings it to the front)
    End Sub
End Class
