Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Diagnostics
Imports System.Windows.Forms

''' <summary>
''' The user prompt (Main.OpenUserPrompt), the mini prompt (Main.OpenMiniPrompt) and the VirusTotal scanner against its
''' stand-in (stubs/virustotal), on items and files each test makes. A prompt's controls are driven through their own
''' events (the handlers the prompt joins to them), on the prompt's thread.
''' </summary>
<Collection("Service")>
Public Class PromptTests
    Implements IDisposable

    Private Const Eicar As String = "X5O!P%@AP[4\PZX54(P^)7CC)7}$EICAR-STANDARD-ANTIVIRUS-TEST-FILE!$H+H*"
    Private ReadOnly main As Main
    Private ReadOnly serviceFolder As String
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "brasavik-prompt-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly timeout As Integer = Settings.Timeout
    Private ReadOnly timerEnabled As Boolean = AppState.PromptTimerEnabled

    Public Sub New(form As MainFormFixture, service As BrasaVikServiceFixture)
        main = form.Form
        serviceFolder = service.Folder
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Settings.Timeout = timeout
        AppState.PromptTimerEnabled = timerEnabled
        Config.AutoAllow = False
        Directory.Delete(folder, True)
    End Sub

    Private Function MakeItem(name As String, content As String, Optional processId As Integer = 0) As ProcessItem
        Dim file = Path.Combine(folder, name)
        IO.File.WriteAllText(file, content)
        Using sha = SHA256.Create()
            Dim hash = String.Concat(sha.ComputeHash(IO.File.ReadAllBytes(file)).Select(Function(b) b.ToString("x2")))
            Return New ProcessItem(processId, name, file, hash, file)
        End Using
    End Function

    ''' <summary>Raises the control's own event (OnClick, OnMouseDown...) as a user's action would.</summary>
    Private Shared Sub Raise(control As Control, method As String, args As EventArgs)
        control.GetType().GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {args.GetType()}, Nothing).Invoke(control, {args})
    End Sub

    ''' <summary>
    ''' Main.OpenUserPrompt for the item (modal, on this thread); once the prompt shows, the action runs on it.
    ''' Returns what the prompt gives back as "allows".
    ''' </summary>
    Private Function OpenUserPrompt(item As ProcessItem, action As Action(Of UserPrompt)) As Boolean
        Dim allowed As Boolean = False
        Dim shown As UserPrompt = Nothing
        Dim failure As Exception = Nothing
        Dim user As New Thread(Sub()
                                   For waited = 1 To 300
                                       shown = Application.OpenForms.OfType(Of UserPrompt)().FirstOrDefault(Function(f) f.Visible AndAlso f.Opacity = 1 AndAlso f.InvokeRequired)
                                       If shown IsNot Nothing Then Exit For
                                       Thread.Sleep(100)
                                   Next
                                   Try
                                       If shown IsNot Nothing AndAlso action IsNot Nothing Then shown.Invoke(Sub() action(shown))
                                   Catch ex As Exception
                                       failure = If(ex.InnerException, ex)
                                       shown.BeginInvoke(Sub() shown.Close())
                                   End Try
                               End Sub)
        user.Start()
        main.OpenUserPrompt(item, allowed, False)
        user.Join()
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
        Assert.NotNull(shown)
        Return allowed
    End Function

    Private Shared Function PumpUntil(condition As Func(Of Boolean), seconds As Integer) As Boolean
        Dim watch = Stopwatch.StartNew()
        While Not condition() AndAlso watch.Elapsed.TotalSeconds < seconds
            Application.DoEvents()
            Thread.Sleep(50)
        End While
        Return condition()
    End Function

    <Fact>
    Public Sub UserPromptShowsTheItemAndAllowGivesItBack()
        Dim item = MakeItem("allowed.exe", "a program")
        Dim allowed = OpenUserPrompt(item, Sub(prompt)
                                                Assert.Equal("ALLOWED.EXE", prompt.ProgramNameTitle.Text)
                                                Assert.Equal(item.ProcessPath, prompt.HashCodeTitle.Text)
                                                Assert.True(prompt.btnBadge.Visible AndAlso prompt.btnBlock2.Visible)
                                                Raise(prompt.btnBadge, "OnClick", EventArgs.Empty)
                                            End Sub)
        Assert.True(allowed)
        Assert.Contains(main.UserLogs.GetUserLog(""), Function(log) log.Path = item.ProcessPath)
    End Sub

    <Fact>
    Public Sub DenyLogsTheItemBlocksItAndEndsItsProcess()
        Using running = Process.Start(New ProcessStartInfo("sleep", "60") With {.UseShellExecute = False})
            Dim item = MakeItem("denied.exe", "a program", running.Id)
            Dim allowed = OpenUserPrompt(item, Sub(prompt) Raise(prompt.btnBlock2, "OnClick", EventArgs.Empty))
            Assert.False(allowed)
            Assert.True(NameManager.IsBlacklisted(item))
            Assert.Equal(2, main.UserLogs.GetUserLog("").Where(Function(log) log.Path = item.ProcessPath).Count())
            Assert.True(running.WaitForExit(10000))
        End Using
    End Sub

    <Fact>
    Public Sub BlockStopsBeforeTheSandboxSinceEveryPathCountsAsTaskKill()
        ' ProcessItem.IsTaskKill compares with a hidden name (""), which every path contains
        Dim item = MakeItem("blocked.exe", "a program")
        PromptGlobals.ExclusionItems.Add(folder)
        PromptGlobals.SelectedUserLogItemIndex = 3
        Dim allowed = OpenUserPrompt(item, Sub(prompt) Raise(prompt.btnBlock1, "OnClick", EventArgs.Empty))
        Assert.False(allowed)
        Assert.Empty(PromptGlobals.ExclusionItems)
        Assert.Equal(-1, PromptGlobals.SelectedUserLogItemIndex)
        Assert.Equal(1, main.UserLogs.GetUserLog("").Where(Function(log) log.Path = item.ProcessPath).Count())
    End Sub

    <Fact>
    Public Sub SandboxStartsTheCommandLineThroughTheTokenCalls()
        Dim marker = Path.Combine(folder, "ran")
        Dim item = MakeItem("sandboxed.sh", "#!/bin/sh" & vbLf & "echo sandboxed > '" & marker & "'" & vbLf)
        Process.Start("chmod", "+x " & item.ProcessPath).WaitForExit()
        Sandbox.CreateLowIntegrityProcess(item.ProcessPath)
        Assert.True(PumpUntil(Function() IO.File.Exists(marker) AndAlso IO.File.ReadAllText(marker) = "sandboxed" & vbLf, 10))
    End Sub

    <Fact>
    Public Sub ConfirmAsksAndAllowsOnYes()
        Dim item = MakeItem("confirmed.exe", "a program")
        Dim allowed = OpenUserPrompt(item, Sub(prompt) Xdo.Answering("Return", Sub() Raise(prompt.PromptDetailsUrl, "OnLinkClicked", New LinkLabelLinkClickedEventArgs(prompt.PromptDetailsUrl.Links(0)))))
        Assert.True(allowed)
    End Sub

    <Fact>
    Public Sub CountdownClosesThePromptWithoutAllowing()
        AppState.PromptTimerEnabled = True
        Settings.Timeout = 2
        Dim watch = Stopwatch.StartNew()
        Dim allowed = OpenUserPrompt(MakeItem("waited.exe", "a program"), Nothing)
        Assert.False(allowed)
        Assert.InRange(watch.Elapsed.TotalSeconds, 1, 10)
    End Sub

    <Fact>
    Public Sub CloseButtonClosesThePromptWithoutAllowing()
        Dim allowed = OpenUserPrompt(MakeItem("closed.exe", "a program"), Sub(prompt) Raise(prompt.FileBadge6, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)))
        Assert.False(allowed)
        ' A path with the UNC prefix loses the prefix only
        Dim unc As New ProcessItem(0, "uncle.exe", "UNC_C:\Tools\UNCLE.EXE", "", "")
        OpenUserPrompt(unc, Sub(prompt) Raise(prompt.FileBadge6, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0)))
        Assert.Equal("C:\Tools\UNCLE.EXE", unc.ProcessPath)
    End Sub

    <Fact>
    Public Sub APromptWhoseLoadFailsClosesWithoutAllowing()
        ' An item without a command line: the prompt's load fails on it. A prompt still open after 20 s is closed
        Dim item As New ProcessItem(0, "failed.exe", MakeItem("failed.exe", "a program").ProcessPath, "", Nothing)
        Dim stuck = False
        Dim allowed = False
        Using watchdog As New Threading.Timer(Sub()
                                                  For Each prompt In Application.OpenForms.OfType(Of UserPrompt)().ToList()
                                                      stuck = True
                                                      prompt.BeginInvoke(Sub() prompt.Close())
                                                  Next
                                              End Sub, Nothing, 20000, 1000)
            main.OpenUserPrompt(item, allowed, False)
        End Using
        Assert.False(stuck)
        Assert.False(allowed)
    End Sub

    <Fact>
    Public Sub HashBoxLinksStartTheirAddresses()
        ' Both links of the hash box reach Process.Start; here no program opens web addresses, so each logs its failure
        Dim log = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BrasaVik.log")
        Dim before = IO.File.ReadAllLines(log).Length
        OpenUserPrompt(MakeItem("linked.exe", "a program"), Sub(prompt)
                                                                Raise(prompt.tb_Filename_Hash, "OnClick", EventArgs.Empty)
                                                                Raise(prompt.FileBadge6, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                                                            End Sub)
        Dim logged = IO.File.ReadAllLines(log).Skip(before).Where(Function(line) line.Contains(" ERROR ")).ToList()
        Assert.Contains(logged, Function(line) line.Contains("ERROR User Prompt: Cannot find the specified file"))
        Assert.Contains(logged, Function(line) line.Contains("ERROR Cannot start process because a file name has not been provided"))
    End Sub

    <Fact>
    Public Sub QuarantineMovesTheFileThroughTheService()
        ' Nothing in the prompt calls QuarantineProcess: it is called on the open prompt
        Dim item = MakeItem("quarantined.exe", "a bad program")
        OpenUserPrompt(item, Sub(prompt)
                                 GetType(UserPrompt).GetMethod("QuarantineProcess", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(prompt, {item})
                                 Raise(prompt.FileBadge6, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                             End Sub)
        Dim quarantined = PromptGlobals.GetQuarantineFolder() & item.ProcessName
        Assert.False(IO.File.Exists(item.ProcessPath))
        Assert.Equal("a bad program", IO.File.ReadAllText(quarantined))
        Assert.Equal(item.ProcessPath, PromptGlobals.LastQuarantinedFile)
        IO.File.Delete(quarantined)
    End Sub

    <Fact>
    Public Sub MiniPromptShowsItsNoticeAndClosesWhenTheTimeIsUp()
        main.OpenMiniPrompt("Notice from a test", Nothing, 0, False)
        Dim mini = main.MiniPromptForm
        Assert.True(mini.Visible)
        Assert.Equal("Notice from a test", mini.MainMessageLabel.Text)
        Assert.True(PumpUntil(Function() mini.lblTimeLeft.Text = CStr(MiniPrompt.DefaultTimeOutValue - 2), 10))
        GetType(MiniPrompt).GetField("mTimeLeft", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(mini, 2)
        Assert.True(PumpUntil(Function() mini.IsDisposed, 10))
    End Sub

    <Fact>
    Public Sub MiniPromptPausesUnderTheMouseAndClosesOnAClick()
        Dim item = MakeItem("flagged.exe", Eicar)
        main.OpenMiniPrompt("", item, 3, True)
        Dim mini = main.MiniPromptForm
        Assert.Equal("3/42", mini.InforLbl_0.Text)
        Assert.Equal(item.ProcessPath.ToUpper(), mini.InforLbl_2.Text)
        Raise(mini.lblEngines, "OnMouseEnter", EventArgs.Empty)
        PumpUntil(Function() False, 3)
        Assert.Equal(CStr(MiniPrompt.DefaultTimeOutValue), mini.lblTimeLeft.Text)
        Raise(mini.InforLbl_2, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
        Assert.True(mini.IsDisposed)
    End Sub

    Private Shared Function StartVirusTotal(port As Integer) As Process
        Dim script = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/virustotal/virustotal.py"))
        Dim server = Process.Start(New ProcessStartInfo("python3", """" & script & """ " & port) With {.UseShellExecute = False})
        For waited = 1 To 100
            Try
                Using client As New Net.Sockets.TcpClient("127.0.0.1", port)
                    Return server
                End Using
            Catch ex As Net.Sockets.SocketException
                Thread.Sleep(100)
            End Try
        Next
        server.Kill()
        Throw New TimeoutException("VirusTotal stand-in")
    End Function

    Private Shared Sub WithVirusTotal(action As Action)
        Dim free As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        free.Start()
        Dim port = CType(free.LocalEndpoint, Net.IPEndPoint).Port
        free.Stop()
        Using server = StartVirusTotal(port)
            BrasaVik.My.MySettings.Default.VirusTotalUrl = "http://127.0.0.1:" & port
            Try
                action()
            Finally
                BrasaVik.My.MySettings.Default.VirusTotalUrl = "https://www.virustotal.com"
                If Not server.HasExited Then server.Kill()
                server.WaitForExit()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ScanFileSendsTheFileAndGetReportGivesItsDetections()
        Dim item = MakeItem("eicar.com", Eicar)
        Dim clean = MakeItem("clean.exe", "a program")
        WithVirusTotal(Sub()
                           Dim scanner As New VirusTotalScanner
                           Assert.True(scanner.GetReport("key", item.ProcessHash))
                           Assert.Equal(0, scanner.GetLastReport().ResponseCode)
                           Assert.True(scanner.ScanFile("key", item.ProcessPath))
                           Assert.Equal(item.ProcessHash, scanner.GetLastScanResult().Sha256)
                           Assert.True(scanner.GetReport("key", item.ProcessHash))
                           Dim report = scanner.GetLastReport()
                           Assert.Equal(1, report.ResponseCode)
                           Assert.Equal(report.Total, report.Positives)
                           Assert.True(report.AreTherePositivesWithoutScanFailed())
                           Assert.Contains(report.Scans, Function(engine) engine.Name = "ClamAV" AndAlso engine.Detected AndAlso engine.Result = "Eicar-Test-Signature")

                           Assert.True(scanner.ScanFile("key", clean.ProcessPath))
                           Assert.True(scanner.GetReport("key", clean.ProcessHash))
                           Assert.False(scanner.GetLastReport().AreTherePositivesWithoutScanFailed())
                           ' A file that is not there: nothing is sent
                           Assert.False(scanner.ScanFile("key", Path.Combine(folder, "missing.exe")))
                       End Sub)
    End Sub

    <Fact>
    Public Sub UserPromptScansWithVirusTotalAndShowsTheReport()
        Dim item = MakeItem("eicar.exe", Eicar)
        Config.AutoAllow = True
        WithVirusTotal(Sub()
                           Using scanner As New VirusTotalScanner
                               scanner.ScanFile("key", item.ProcessPath)
                           End Using
                           OpenUserPrompt(item, Sub(prompt)
                                                    Assert.Equal("Eicar-Test-Signature", prompt.resulstTxt.Text)
                                                    Assert.Equal("Virus:DOS/EICAR_Test_File", prompt.resulstTxt3.Text)
                                                    Raise(prompt.FileBadge6, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
                                                End Sub)
                       End Sub)
    End Sub
End Class
