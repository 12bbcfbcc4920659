Imports System.Reflection
Imports BrasaVik

''' <summary>
''' New-process messages, written by the sender stand-in (stubs/winapi/sender.c) to the pipe that the Windows-DLL
''' stand-in plays, to a handler running in the test process on the Main form made through My.Forms. Each test has a
''' pipe folder of its own (BRASAVIK_PIPE_DIR) and builds the sender into it.
''' The program's own choice (Main's InitializePowerMonitoring) here is NewProcessHandler: its pipe name and reply tokens
''' are hidden (""), and it stops at its hidden literals before any decision. NewProcessHandlerXP, the program's handler
''' below Windows 6.1, holds its lists and pipe name in plain text and decides; its reply tokens are hidden too, so both
''' its answers are the same empty reply, and its decision shows in what it does around the reply.
''' </summary>
<Collection("Service")>
Public Class NewProcessTests
    Implements IDisposable

    Private Const XPPipe = "\\.\pipe\ShieldNew"
    Private ReadOnly form As Main
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "brasavik-pipes-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly sender As String = Path.Combine(folder, "sender")
    Private handler As IDisposable
    Private Shared ReadOnly Watcher As FieldInfo = GetType(Main).GetField("newProcessWatcher", BindingFlags.NonPublic Or BindingFlags.Instance)

    Public Sub New(fixture As MainFormFixture, service As BrasaVikServiceFixture)
        form = fixture.Form
        Directory.CreateDirectory(folder)
        Dim source = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/winapi/sender.c"))
        Using gcc = Process.Start(New ProcessStartInfo("gcc", "-O2 -o '" & sender & "' '" & source & "'") With {.UseShellExecute = False})
            gcc.WaitForExit()
        End Using
        Environment.SetEnvironmentVariable("BRASAVIK_PIPE_DIR", folder)
        form.RecentBlockedProcesses.Clear()
        Watcher.SetValue(form, Nothing)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        handler?.Dispose()
        Watcher.SetValue(form, Nothing)
        Configs.CurrentVSMode = VSMode.DisableProtection
        Environment.SetEnvironmentVariable("BRASAVIK_PIPE_DIR", Nothing)
        Directory.Delete(folder, True)
    End Sub

    ''' <summary>The sender's output for one message (its own waits are bounded).</summary>
    Private Function Send(timeoutSeconds As Integer, ParamArray arguments As String()) As String
        Dim info As New ProcessStartInfo(sender, String.Join(" ", arguments.Select(Function(a) "'" & a & "'"))) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        info.EnvironmentVariables("BRASAVIK_PIPE_DIR") = folder
        info.EnvironmentVariables("BRASAVIK_SENDER_TIMEOUT") = CStr(timeoutSeconds)
        Using run = Process.Start(info)
            Dim output = run.StandardOutput.ReadToEnd().Trim()
            run.WaitForExit()
            Console.WriteLine("sender " & String.Join(" ", arguments) & " -> " & output)
            Return output
        End Using
    End Function

    Private Function StartXPHandler(mode As VSMode) As NewProcessHandlerXP
        Configs.CurrentVSMode = mode
        Dim xp = New NewProcessHandlerXP(10)
        handler = xp
        ' Its 1 ms timer (the WMI command-line watcher; Mono has no WMI) would flood Mono's ThreadPool: stopped here
        Dim timer = GetType(NewProcessHandlerXP).GetField("timer1", BindingFlags.NonPublic Or BindingFlags.Instance)
        For waited = 1 To 100
            If timer.GetValue(xp) IsNot Nothing Then Exit For
            Threading.Thread.Sleep(50)
        Next
        CType(timer.GetValue(xp), Threading.Timer).Change(Threading.Timeout.Infinite, Threading.Timeout.Infinite)
        Return xp
    End Function

    Private Function Whitelisted(path As String) As Boolean
        Return NameManager.GetWhitelist().Any(Function(p) p.ProcessPath = path)
    End Function

    <Fact>
    Public Sub TheProgramsHandlerTakesTheMessageButStopsAtItsHiddenLiteralsWithoutReply()
        Dim log = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BrasaVik.log")
        Dim logged = If(File.Exists(log), File.ReadAllText(log).Length, 0)
        Configs.CurrentVSMode = VSMode.SmartON
        Assert.True(CBool(GetType(Main).GetMethod("InitializePowerMonitoring", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, Nothing)))
        handler = CType(Watcher.GetValue(form), IDisposable)
        Assert.NotNull(handler)

        ' A command line for CommandLineHandler's rules, then messages in no format at all: all stop in
        ' CommandLineChars (field 0) at Replace("", ""), inside CheckProcess's Try; the pipe gets no reply. Each failed
        ' message frees its slot: more messages than the handler's 10 slots are all taken
        Assert.Equal("no reply", Send(1, "", "c:\windows\system32\cmd.exe", "cmd.exe /c dir", "1234"))
        For message = 1 To 10
            Assert.Equal("no reply", Send(1, "", "--raw", "not a message"))
        Next
        Dim errors = Function() File.ReadAllText(log).Substring(logged).Split({"NewProcessHandler.CommandLineChars"}, StringSplitOptions.None).Length - 1
        Dialogs.Pump(10000, Function() errors() = 11)
        Assert.Equal(11, errors())
    End Sub

    <Fact>
    Public Sub AWhitelistedProcessIsAllowedWithoutAPrompt()
        Dim item As New ProcessItem(0, "known.exe", "\known\known.exe", form.BrasaVikService.GetSHA256("\known\known.exe"), "")
        NameManager.AddToWhitelist(item)
        StartXPHandler(VSMode.SmartON)
        Assert.Equal("reply (0 bytes): """"", Send(30, XPPipe, "c:\known\known.exe", "", "0"))
    End Sub

    <Fact>
    Public Sub DisabledAndExpiredAllowWithoutAPromptTrainingAddsToTheWhitelist()
        StartXPHandler(VSMode.DisableProtection)
        Assert.Equal("reply (0 bytes): """"", Send(30, XPPipe, "c:\modes\disabled.exe", "", "0"))
        Configs.CurrentVSMode = VSMode.Expired
        Assert.Equal("reply (0 bytes): """"", Send(30, XPPipe, "c:\modes\expired.exe", "", "0"))
        Assert.False(Whitelisted("\modes\disabled.exe") Or Whitelisted("\modes\expired.exe"))

        Configs.CurrentVSMode = VSMode.Training
        Assert.Equal("reply (0 bytes): """"", Send(30, XPPipe, "c:\modes\training.exe", "", "0"))
        Assert.True(Whitelisted("\modes\training.exe"))
    End Sub

    <Fact>
    Public Sub TheProgramsOwnFilesAskForTheAdminPasswordWhenOneIsSet()
        Dim handle = form.Handle   ' the password dialog is shown on the form's thread, this one
        StartXPHandler(VSMode.SmartON)
        GlobalVars.authResult = "secret"
        Try
            Dim reply As String = Nothing
            Dim sending As New Threading.Thread(Sub() reply = Send(30, XPPipe, "c:\brasavik\brasavikUI.exe", "", "0"))
            Dim seen = Dialogs.Answering("OK", Sub()
                                                   sending.Start()
                                                   Dialogs.Pump(30000, Function() Not sending.IsAlive)
                                               End Sub, "wrong")
            Assert.Single(seen.OfType(Of Password)())
            Assert.Empty(seen.OfType(Of UserPrompt)())
            Assert.Equal("reply (0 bytes): """"", reply)
        Finally
            GlobalVars.authResult = Nothing
        End Try
    End Sub

    <Fact>
    Public Sub AnUnknownProcessIsPromptedAndDeniedWhenThePromptAnswersDeny()
        StartXPHandler(VSMode.SmartON)
        Dim reply As String = Nothing
        Dim sending As New Threading.Thread(Sub() reply = Send(30, XPPipe, "c:\unknown\unknown.exe", "", "0"))
        sending.Start()
        Dim prompt As UserPrompt = Nothing
        For waited = 1 To 300
            prompt = Windows.Forms.Application.OpenForms.OfType(Of UserPrompt)().FirstOrDefault()
            If prompt IsNot Nothing AndAlso prompt.Visible Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.NotNull(prompt)
        ' The test answers: a click on the prompt's Deny button, again while the prompt is still up; the pointer goes
        ' back after (with no window manager, keys go to the window under it)
        Dim deny As Object = prompt.btnBlock2
        Dim pointer = Xdo.Run("getmouselocation").Split(" "c).Take(2).Select(Function(p) p.Substring(2))
        For clicks = 1 To 30
            Try
                Dim corner As Object = prompt.Invoke(Function() deny.PointToScreen(deny.ClientRectangle.Location))
                Xdo.Run("mousemove " & corner.X + deny.Width \ 2 & " " & corner.Y + deny.Height \ 2 & " click 1")
            Catch closed As InvalidOperationException
            End Try
            If sending.Join(1000) Then Exit For
        Next
        Xdo.Run("mousemove " & String.Join(" ", pointer))
        Assert.True(sending.Join(30000))
        Assert.Equal("reply (0 bytes): """"", reply)
        Assert.True(NameManager.IsBlacklisted(New ProcessItem(0, "unknown.exe", "\unknown\unknown.exe", "", "")))
        Assert.False(Whitelisted("\unknown\unknown.exe"))
    End Sub
End Class
