' Runs a named-pipe server that answers per-process start requests and decides whether each
' started program is let through or stopped. A background dispatcher keeps one pipe instance
' waiting per free ThreadList slot and hands each to a thread-pool callback. Each callback reads
' the program path, finds its process ID and command line, and passes the item through exemption
' rules, password checks and training lookups. It may also prompt the user, and it writes a reply
' before disconnecting. A one-millisecond timer separately inspects running cmd.exe command lines
' and kills those the command-line handler rejects.
Imports System.IO
Imports System.Management
Imports System.Threading
Imports Microsoft.Win32.SafeHandles

Public Class NewProcessHandlerXP
    Implements IDisposable

    Dim MainForm As Main

    ''' <summary>
    ''' Created with the object but started only at the end of the constructor, after ThreadList is
    ''' filled, because StartHandling reads the slots at once.
    ''' </summary>
    Private WorkerThread As Thread = New Thread(AddressOf Me.StartHandling)
    Private ShouldStop As Boolean = False
    ''' <summary>
    ''' Local-machine pipe name; every PipeCallBack creates another instance of this same pipe, so
    ''' several clients can be served at once.
    ''' </summary>
    Private pname As String = "\\.\pipe\" + "ShieldNew"
    Private busyStatus As String = ""
    Private pipeBuffer(2048) As Byte
    Private sendBuffer() As Byte
    ''' <summary>
    ''' Slot pool: a slot's Used flag is set by the dispatcher and cleared by PipeCallBack when its
    ''' request ends, and its events let the dispatcher wait for callbacks.
    ''' </summary>
    Private ThreadList() As ThreadDetails
    ''' <summary>
    ''' Highest valid index into ThreadList, one less than the requested thread count.
    ''' </summary>
    Private MaxThreads As Int32
    ''' <summary>
    ''' Set by HandleNewProcess after an accepted password; the next password-guarded request
    ''' consumes it and clears it again.
    ''' </summary>
    Private PasswordValidated As Boolean = False
    Private timerDelegate As TimerCallback
    Private timer1 As System.Threading.Timer
    ''' <summary>
    ''' Completion flag for the asynchronous WMI read in getcommandline, set by ManagementCompleted
    ''' or by the poll timeout.
    ''' </summary>
    Private CommandLineSet As Boolean
    Private _disposed As Boolean

    Public Sub New(ByVal threadCount As Integer)
        Console.WriteLine("Starting NewProcessHandlerXP")
        MainForm = My.Forms.Main
        ' For example, threadCount 4 gives MaxThreads 3 and a ThreadList with indices 0 to 3, so
        ' four slots.
        MaxThreads = threadCount - 1
        ReDim ThreadList(MaxThreads)
        For i As Integer = 0 To MaxThreads
            ThreadList(i) = New ThreadDetails()
        Next
        ' A background thread does not keep the application alive when the main form closes.
        WorkerThread.IsBackground = True
        WorkerThread.Priority = ThreadPriority.Highest
        WorkerThread.Start()
    End Sub

    Public Sub StartHandling()

        Dim ThreadObj As ThreadDetails
        Dim plist As List(Of ManualResetEvent)
        Dim index As Integer
        Dim i As Integer

        timerDelegate = AddressOf Me.TimerStatusCallback

        ' Due time and period are both 1 ms, so TimerStatusCallback runs about every millisecond
        ' on timer threads for the life of the handler.
        timer1 = New System.Threading.Timer(timerDelegate, Nothing, 1, 1)

        GlobalVars.IsDisabling = False

        While ShouldStop = False
            ThreadObj = Nothing
            ' Takes the first slot whose Used flag is False; if every slot is busy ThreadObj stays
            ' Nothing.
            For index = 0 To MaxThreads
                If ThreadList(index).Used = False Then
                    ThreadObj = ThreadList(index)
                    Exit For
                End If
            Next

            ' With no free slot nothing is queued, but the wait below still runs, so the loop does
            ' not spin until a busy slot signals.
            If ThreadObj Is Nothing Then
                Console.WriteLine("No free threads...waiting")
            Else
                ' Marked Used before queuing so the next loop pass cannot hand the same slot to a
                ' second callback.
                ThreadObj.Used = True
                System.Threading.ThreadPool.QueueUserWorkItem(New WaitCallback(AddressOf Me.PipeCallBack), ThreadObj)
            End If

            ' Collects the StartedEvent of every slot in use, including the one just queued.
            plist = New List(Of ManualResetEvent)
            For i = 0 To MaxThreads
                If ThreadList(i).Used Then
                    plist.Add(ThreadList(i).StartedEvent)
                End If
            Next

            ' Blocks until all used slots have signalled StartedEvent, which PipeCallBack does
            ' once a client connects or when it finishes, so a new pipe instance is only created
            ' after the waiting one has a client. ShouldStop is only checked after this returns.
            WaitHandle.WaitAll(plist.ToArray())

        End While

    End Sub

    ''' <summary>
    ''' Linear search of the training list, relying on ProcessItem.Equals; an empty list returns
    ''' False.
    ''' </summary>
    Private Function itemEquals(ByVal item As ProcessItem) As Boolean
        For Each existingItem As ProcessItem In TrainingManager.GetProcessItems()
            If existingItem.Equals(item) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Serves one client on one pipe instance: read a path, build a ProcessItem, decide IsExemption
    ''' through the steps below in order, reply, disconnect, and close the console window of a
    ''' stopped program. Later steps overwrite IsExemption set by earlier ones.
    ''' </summary>
    Private Sub PipeCallBack(state As Object)
        Dim ThreadDetails As ThreadDetails = state
        Dim nativeOverlapped As Threading.NativeOverlapped
        Dim bytesWritten As Integer
        Dim pipeBuffer(2048) As Byte
        Dim sendBuffer() As Byte

        Using security As SecurityAttributes = SecurityAttributes.Create()
            ' Each callback owns its own pipe handle; the Using block releases it when the
            ' callback ends.
            Using pipeHandle As SafeFileHandle = kernel32.CreateNamedPipe(pname, 3, 6, 255, 2048, 2048, 0, security)

                Try
                    If pipeHandle.IsInvalid Then
                        Return
                    End If

                    ' All the handling below runs only when ConnectNamedPipe reports a connected
                    ' client; otherwise the method falls straight through to the Finally block.
                    If kernel32.ConnectNamedPipe(pipeHandle, CType(nativeOverlapped, Threading.NativeOverlapped)) Then
                        Dim currentProcess As ProcessItem

                        ' Signalled as soon as a client is connected so the dispatcher can open
                        ' the next pipe instance while this request is still being handled.
                        ThreadDetails.StartedEvent.Set()
                        kernel32.ReadFile(pipeHandle, pipeBuffer, 2048, bytesWritten, CType(nativeOverlapped, Threading.NativeOverlapped))

                        ' The buffer holds UTF-16 text; 10 bytes read give an upper bound of 5, so
                        ' 6 chars, of which BlockCopy fills 5 and the last stays a null char.
                        Dim chars() As Char = New Char(CInt(bytesWritten / 2)) {}
                        Buffer.BlockCopy(pipeBuffer, 0, chars, 0, bytesWritten)

                        Dim data As String = New String(chars)
                        ' Fields are separated by line feeds, but only the first field, the
                        ' program path, is used here.
                        Dim commands As String() = data.Split(New Char() {ControlChars.Lf}, StringSplitOptions.None)
                        Dim processId As Integer = 0
                        Dim processName As String = String.Empty
                        Dim processPath As String = String.Empty
                        Dim commandLine As String = String.Empty
                        Dim fullcommand As String = String.Empty

                        If commands.Length > 0 Then
                            ' The string is passed as a character array; CheckInvalidPath
                            ' lowercases it, strips invalid path chars, including the trailing
                            ' null, and removes "c:".
                            processPath = CheckInvalidPath(commands(0))
                        End If

                        If processPath.StartsWith("Device") Then
                            processPath = processPath.Replace("Device", "")
                        End If

                        If processPath.StartsWith("\??\") Then
                            processPath = processPath.Replace("\??\", "")
                        End If

                        ' Everything after the last backslash; "\windows\system32\notepad.exe"
                        ' gives "notepad.exe", and a path with no backslash gives the whole string
                        ' back, because LastIndexOf returns -1.
                        processName = processPath.Substring(processPath.LastIndexOf("\") + 1)

                        ' processId was just set to 0, so this lookup always runs.
                        If processId = 0 Then
                            Dim sameNameProcesses() As Process = Process.GetProcessesByName(Path.GetFileNameWithoutExtension(processPath).ToLower)
                            Dim candidate As Process

                            ' When several processes share the name, the last one not in
                            ' UnkillableProcessCache wins; if all are cached, processId stays 0.
                            For Each candidate In sameNameProcesses
                                If Not GlobalVars.UnkillableProcessCache.Contains(CStr(candidate.Id)) Then
                                    processId = candidate.Id
                                End If
                            Next

                            ' The cache is rebuilt from every running process ID, so the next
                            ' request only matches processes started after this point.
                            GlobalVars.UnkillableProcessCache.Clear()

                            For Each runningProcess As Process In Process.GetProcesses()
                                GlobalVars.UnkillableProcessCache.Add(CStr(runningProcess.Id))
                            Next
                        End If
                        ' A failed or empty WMI lookup yields Nothing, turned into an empty string
                        ' so later Contains calls do not fail.
                        commandLine = If(getcommandline(processId), String.Empty)

                        Dim mode As VSMode = MainForm.GetMode()

                        Dim IsExemption As Boolean = False
                        Dim isNewProcess As Boolean = True

                        currentProcess = New ProcessItem(processId, processName, processPath, MainForm.BrasaVikService.GetSHA256(processPath), commandLine)
                        ' Published globally before any decision, so other code can see the item
                        ' currently being handled.
                        GlobalVars.SelectedProcess = currentProcess

                        ' Paths beginning with "UNKNOWN" go through the system-command rules; the
                        ' hash is then recomputed from the same path.
                        If currentProcess.ProcessPath.StartsWith("UNKNOWN") Then
                            CheckSystemCommand(currentProcess, IsExemption)
                            currentProcess.ProcessHash = MainForm.BrasaVikService.GetSHA256(currentProcess.ProcessPath)

                            If IsExemption And IsAllowedSystemProcess(currentProcess) Then
                                TrainingManager.TrainProcess(currentProcess)
                                Console.WriteLine("Process Started: " + currentProcess.ProcessPath)
                            End If
                        End If

                        ' A program already in the training list is exempt only while no
                        ' authResult is set.
                        If itemEquals(currentProcess) And GlobalVars.authResult = Nothing Then
                            IsExemption = True
                        End If

                        If Not IsExemption Then
                            ' Rate limit: a program already in the recent list, or a full list of
                            ' five, is marked not new, so neither ProcessChecker nor the prompt
                            ' runs and it is treated as stopped. Otherwise it is recorded and
                            ' removed again at the end if exempted.
                            If MainForm.RecentBlockedProcesses.Contains(currentProcess) Or MainForm.RecentBlockedProcesses.Count >= 5 Then
                                IsExemption = False
                                isNewProcess = False
                            Else
                                MainForm.RecentBlockedProcesses.Add(currentProcess)
                            End If
                        End If

                        ' While an authResult is set, the listed executable names are decided only
                        ' by the password dialog, and isNewProcess is cleared so the later checks
                        ' and prompt are skipped.
                        If GlobalVars.authResult <> Nothing AndAlso (currentProcess.ProcessName = "brasavikpatcher.exe" Or currentProcess.ProcessName = "brasavikservice.exe" Or currentProcess.ProcessName = "brasavikui.exe" Or currentProcess.ProcessName = "installer.exe" Or currentProcess.ProcessName = "patch.exe" Or currentProcess.ProcessName = "option.exe" Or currentProcess.ProcessName = "uninstaller.exe" Or currentProcess.ProcessName = "logonui.exe") Then
                            GlobalVars.AuthResultCode = "1"

                            '////////GUI BLOCKING FIX FOR ALL ACCEPTING///////
                            If Not MainForm.InvokeRequired Then
                                ' The dialog is a form, so it must run on the UI thread; Invoke
                                ' marshals the call and returns its Boolean.
                                IsExemption = HandleNewProcess(currentProcess)
                            Else
                                IsExemption = DirectCast(MainForm.Invoke(Function() HandleNewProcess(currentProcess)), Boolean)
                            End If

                            ' String comparison: any AuthMethod ordering below "2" drops a
                            ' validated password after this one use.
                            If GlobalVars.AuthMethod < "2" Then
                                PasswordValidated = False
                            End If
                            isNewProcess = False

                            ' Cleared so the next dialog starts without an accepted password.
                            GlobalVars.PasswordAccepted = False
                        End If

                        ' Runs only for new programs not yet exempt; ProcessChecker may only set
                        ' the flag, or clear it on error.
                        If Not IsExemption And isNewProcess Then
                            ProcessChecker(currentProcess, IsExemption)
                        End If

                        If Not IsExemption And isNewProcess Then
                            ' Only these extensions get an interactive prompt, which may set
                            ' IsExemption through its ByRef argument; any other path is let
                            ' through without asking.
                            If currentProcess.ProcessPath.EndsWith(".exe") Or currentProcess.ProcessPath.EndsWith(".bat") Or currentProcess.ProcessPath.EndsWith(".cmd") Or currentProcess.ProcessPath.EndsWith(".docm") Or currentProcess.ProcessPath.EndsWith(".pptx") Or currentProcess.ProcessPath.EndsWith(".vbs") Or currentProcess.ProcessPath.EndsWith(".potx") Or currentProcess.ProcessPath.EndsWith(".xl") Or currentProcess.ProcessPath.EndsWith(".pot") Or currentProcess.ProcessPath.EndsWith(".sldx") Or currentProcess.ProcessPath.EndsWith(".ppt") Or currentProcess.ProcessPath.EndsWith(".sldm") Or currentProcess.ProcessPath.EndsWith(".xls") Or currentProcess.ProcessPath.EndsWith(".xlm") Or currentProcess.ProcessPath.EndsWith(".doc") Or currentProcess.ProcessPath.EndsWith(".scr") Or currentProcess.ProcessPath.EndsWith(".rtf") Then
                                MainForm.OpenUserPrompt(currentProcess, IsExemption, False)
                            Else
                                Console.WriteLine("Not asking for permission for " + currentProcess.ProcessPath)
                                IsExemption = True
                            End If

                            ' A program exempted by the prompt or by extension is added to the
                            ' training list.
                            If IsExemption Then
                                TrainingManager.TrainProcess(currentProcess)
                            End If
                        End If

                        ' The reply text differs by decision, and an exempted program is taken off
                        ' the recent-blocked list so it no longer counts toward the limit of five.
                        If Not IsExemption Then
                            sendBuffer = System.Text.Encoding.Unicode.GetBytes(busyStatus)
                        Else
                            sendBuffer = System.Text.Encoding.Unicode.GetBytes("")
                            MainForm.RecentBlockedProcesses.Remove(currentProcess)
                        End If

                        kernel32.WriteFile(pipeHandle, sendBuffer, sendBuffer.Length, bytesWritten, CType(nativeOverlapped, Threading.NativeOverlapped))

                        ' Disconnecting frees the client before the window-closing loop below,
                        ' which can take many seconds.
                        kernel32.DisconnectNamedPipe(pipeHandle)

                        ' For a stopped program, looks for a console window and sends it a message
                        ' once found, which ends the loop.
                        If Not IsExemption Then
                            Dim windowClosed As Boolean = False
                            Dim attempts As Integer = 1
                            Dim windowTitle As String = currentProcess.ProcessPath
                            Dim windowHandle As Integer

                            ' These names have known console window titles; for any other program
                            ' the title searched for is its full path.
                            If currentProcess.ProcessName = "cmd.exe" Or currentProcess.ProcessName = "powershell.exe" Or currentProcess.ProcessName = "regedit.exe" Or currentProcess.ProcessName = "wscript.exe" Or currentProcess.ProcessName = "cscript.exe" Then
                                If currentProcess.ProcessName = "cmd.exe" Then
                                    windowTitle = "Command Prompt"
                                End If
                                If currentProcess.ProcessName = "regedit.exe" Then
                                    windowTitle = "Registry Editor"
                                End If
                                If currentProcess.ProcessName = "powershell.exe" Then
                                    windowTitle = "Windows PowerShell"
                                End If
                                If currentProcess.ProcessName = "wscript.exe" Then
                                    windowTitle = "Windows Script Host"
                                End If
                            End If

                            ' attempts starts at 1 and the loop ends before 30000, so at most
                            ' 29999 lookups with a 1 ms sleep after each miss.
                            While Not windowClosed And attempts < 30000
                                windowHandle = CInt(user32.FindWindow("ConsoleWindowClass", windowTitle))
                                If windowHandle <> 0 Then
                                    user32.SendMessage(CType(windowHandle, IntPtr), 16, CType(0, IntPtr), CType(0, IntPtr))
                                    windowClosed = True
                                    windowHandle = 0
                                Else
                                    attempts += 1
                                    Thread.Sleep(1)
                                End If
                            End While
                        End If

                    End If

                Catch ex As Exception
                    DeveloperLog.LogError("Error Processing Program Pipe: " & ex.Message & "    " & ex.StackTrace)
                Finally
                    ' Runs on every exit, including the early Return and exceptions; the handle is
                    ' closed explicitly only while protection is being disabled, otherwise the
                    ' Using block releases it.
                    kernel32.FlushFileBuffers(pipeHandle)
                    If GlobalVars.IsDisabling Then
                        kernel32.CloseHandle(pipeHandle)
                    End If
                    Utilities.FlushMemory()
                    ' Set again here so the dispatcher's WaitAll is released even when no client
                    ' ever connected or an exception came before the earlier Set.
                    ThreadDetails.StartedEvent.Set()
                    ThreadDetails.DoneEvent.Set()
                    ' Cleared last, after both events, so the dispatcher can only reuse the slot
                    ' once this callback has finished.
                    ThreadDetails.Used = False
                End Try

            End Using
        End Using

    End Sub

    ''' <summary>
    ''' Decides exemption for a new program by trying rules in a fixed order and returning at the
    ''' first match; a match may exempt the program, train it, or return with IsExemption unchanged.
    ''' Any exception forces IsExemption False.
    ''' </summary>
    Private Sub ProcessChecker(ThisProcess As ProcessItem, ByRef IsExemption As Boolean)
        Dim digtialSignature As String

        Try

            Dim smartMode As VSMode = MainForm.GetMode()

            If ThisProcess Is Nothing Then
                Exit Sub
            End If

            ' For the patcher path only the signature text and a file size strictly between the
            ' two bounds lead to a Yes/No box; Yes ends this whole application with exit code -1.
            If ThisProcess.ProcessPath.Contains("brasavikpatcher.exe") Then
                digtialSignature = Utilities.VerifyDigitalSignature(ThisProcess.ProcessPath)

                If (digtialSignature = "Correct Signature 1533") And (My.Computer.FileSystem.GetFileInfo(ThisProcess.ProcessPath).Length > 4379160) And (My.Computer.FileSystem.GetFileInfo(ThisProcess.ProcessPath).Length < 4579160) Then
                    If MessageBox.Show("Trying to patch BrasaVik from 1533 to 1539? Click Yes", "BrasaVik", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation) = DialogResult.Yes Then
                        Environment.Exit(-1)
                    End If
                End If
            End If

            ' Name equal to path means the path had no backslash. Command lines naming the two
            ' listed strings are refused in SmartON and AlwaysON and left undecided in other
            ' modes; any other command line is exempt.
            If ThisProcess.ProcessName = ThisProcess.ProcessPath Then
                If ThisProcess.CommandLine.Contains("brasavik.exe") Or ThisProcess.CommandLine.Contains("taskkill") Then
                    If smartMode = VSMode.SmartON Or smartMode = VSMode.AlwaysON Then
                        IsExemption = False
                        Exit Sub
                    Else
                        Exit Sub
                    End If
                Else
                    Console.WriteLine("Due to being called from command line itself...returning true: " + ThisProcess.ProcessPath)
                    IsExemption = True
                    Exit Sub
                End If
            End If

            ' These command-line strings return with IsExemption unchanged.
            If ThisProcess.CommandLine.Contains("findstr") Or ThisProcess.CommandLine.Contains("tasklist") Then
                Exit Sub
            End If

            ' An approved program also returns with IsExemption unchanged.
            If TrainingManager.IsApprovedProcess(ThisProcess) Then
                Exit Sub
            End If

            ' Disabled or expired protection lets every remaining program run without training it.
            If smartMode = VSMode.DisableProtection Or smartMode = VSMode.Expired Then
                Console.WriteLine("Warning: BrasaVik is disabled responding to training process: " + ThisProcess.ProcessPath)
                IsExemption = True
                Exit Sub
            End If

            ' Training mode exempts and records every program reaching this point.
            If smartMode = VSMode.Training Then
                TrainingManager.TrainProcess(ThisProcess)
                IsExemption = True
                Console.WriteLine("Whitelist enabled, responding to training process: " + ThisProcess.ProcessPath)
                Exit Sub
            End If

            ' System32 programs outside the restricted categories are trained and let through.
            If IsAllowedSystemProcess(ThisProcess) Then
                TrainingManager.TrainProcess(ThisProcess)
                IsExemption = True
                Console.WriteLine("Restricted: " + ThisProcess.ProcessPath)
                Exit Sub
            End If

            'User wants ProgramFiles enabled so lets check if process is in programfiles folder
            If GlobalVars.EnableProgramFilesWhitelist And ThisProcess.IsProgramFilesProcess Then
                TrainingManager.TrainProcess(ThisProcess)
                IsExemption = True
                Console.WriteLine("Process is in the Program Files folder: " + ThisProcess.ProcessPath)
                Exit Sub
            End If

            ' In SmartOFF, a program is exempted and trained unless SmartModeIsDisabled is True
            ' and CheckTrainingStatus matches its path.
            If smartMode = VSMode.SmartOFF AndAlso (GlobalVars.SmartModeIsDisabled = False Or Not CheckTrainingStatus(ThisProcess)) Then
                TrainingManager.TrainProcess(ThisProcess)
                IsExemption = True
                Console.WriteLine("Smart Mode on but configured to not look at training: " + ThisProcess.ProcessPath)
                Exit Sub
            End If

            If TrainingManager.IsTrainingDirectory(ThisProcess) Then
                TrainingManager.TrainProcess(ThisProcess)
                Console.WriteLine("Process is in a training directory: " + ThisProcess.ProcessPath)
                IsExemption = True
                Exit Sub
            End If

            ' The signature result is kept in GlobalVars.PrevProcPath and looked up in
            ' WhitelistedDirectories; a match trains and exempts the program.
            If GlobalVars.EnableSmartWhitelist = True Then
                GlobalVars.PrevProcPath = Utilities.VerifyDigitalSignature(ThisProcess.ProcessPath)

                If GlobalVars.PrevProcPath <> Nothing And GlobalVars.WhitelistedDirectories.Contains(GlobalVars.PrevProcPath) Then
                    TrainingManager.TrainProcess(ThisProcess)
                    IsExemption = True
                    Console.WriteLine("Process has a whitelisted signature: " + ThisProcess.ProcessPath)
                    Exit Sub
                End If
            End If

        Catch ex As Exception
            Console.WriteLine("Error in ProcessChecker: " + ex.Message + "  " + ex.StackTrace)
            DeveloperLog.LogError("Error in ProcessChecker: " + ex.Message + "  " + ex.StackTrace)
            IsExemption = False
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when system-process restrictions are on, the program is a System32
    ''' process, and none of the categories below matches. For example, cmd from System32 with
    ''' GlobalVars.Cmd True returns False.
    ''' </summary>
    Private Function IsAllowedSystemProcess(ByVal NewProc As ProcessItem) As Boolean

        ' Empty Then branch: execution continues only when both conditions hold; otherwise the
        ' function returns False.
        If (GlobalVars.EnableSystemProcessRestrictions = True And (NewProc.IsSystem32Process = True)) Then
        Else
            Return False
        End If

        If (((NewProc.IsWScript = True) And (GlobalVars.Windows_Script_Host = True))) Then
            Return False
        End If
        If (((NewProc.IsCScript = True) And (GlobalVars.Windows_Script_Host2 = True))) Then
            Return False
        End If
        If (((NewProc.IsRundll32 = True) And (GlobalVars.rundll32 = True))) Then
            Return False
        End If
        If (((NewProc.IsCopy = True) And (GlobalVars.copy = True))) Then
            Return False
        End If
        If (((NewProc.IsCmd = True) And (GlobalVars.Cmd = True))) Then
            Return False
        End If
        If (((NewProc.IsPowerShell = True) And (GlobalVars.PowerShell = True))) Then
            Return False
        End If
        ' TaskKill and TsKill are refused regardless of any setting.
        If (((NewProc.IsTaskKill = True))) Then
            'Dont train
            Return False
        End If
        If (((NewProc.IsTsKill = True))) Then
            'Dont train
            Return False
        End If
        If (((NewProc.IsRegEdit = True) And (GlobalVars.RegistryEditor = True))) Then
            Return False
        End If
        If (((NewProc.IsRegSvr = True) And (GlobalVars.RegistrySevice = True))) Then
            Return False
        End If
        If (((NewProc.IsJava = True) And (GlobalVars.Java = True))) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' True for paths under either program files directory, paths containing the service folder
    ''' text, or .cab files; these are tested with case-sensitive StartsWith, Contains and EndsWith.
    ''' </summary>
    Private Function CheckTrainingStatus(ByVal NewProc As ProcessItem) As Boolean
        If NewProc.ProcessPath.StartsWith(TrainingManager.ProgramFilesDirectory) Then
            Return True
        ElseIf NewProc.ProcessPath.StartsWith(TrainingManager.ProgramFilesDirectory2) Then
            Return True
        ElseIf NewProc.ProcessPath.Contains("brasavik\service") Then
            Return True
        ElseIf NewProc.ProcessPath.EndsWith(".cab") Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Alternates per call: without a validated password it shows the modal Password dialog and
    ''' remembers acceptance; with one it consumes it, clears the flag and returns True without a
    ''' dialog.
    ''' </summary>
    Private Function HandleNewProcess(ByVal NewProzess As ProcessItem) As Boolean
        Dim IsExemption As Boolean

        If Not PasswordValidated Then
            Using Pass As New Password("Password")
                Pass.ShowDialog()

                ' GlobalVars.PasswordAccepted is read after the dialog closes, so the dialog is
                ' expected to set it.
                If GlobalVars.PasswordAccepted Then
                    PasswordValidated = True
                    IsExemption = True
                Else
                    PasswordValidated = False
                    IsExemption = False
                End If

            End Using
        Else
            PasswordValidated = False
            Return True
        End If

        Return IsExemption

    End Function

    ''' <summary>
    ''' Applies system-command rules to a program whose path starts with "UNKNOWN". Later
    ''' assignments override earlier ones: the base UNKNOWN rule, then the restriction prefixes, the
    ''' authResult names, the exact system paths, and finally SmartOFF, which exempts everything.
    ''' </summary>
    Private Sub CheckSystemCommand(NewProc As ProcessItem, ByRef IsExemption As Boolean)
        Dim current As VSMode = MainForm.GetMode

        ' Only these two exact values are exempt here; other "UNKNOWN..." paths start from the
        ' caller's value, which is False.
        If (NewProc.ProcessPath = "UNKNOWN") Or (NewProc.ProcessPath = "UNKNOWN2") Then
            IsExemption = True
        End If

        ' Prefixes are compared case-sensitively, so only paths written in these capitals match; a
        ' match is exempt unless a tool below is switched off in SmartON or AlwaysON.
        If (GlobalVars.EnableSystemProcessRestrictions) And Not NewProc.ProcessPath.Contains("system32") Then
            If (NewProc.ProcessPath.StartsWith("CMD") Or (NewProc.ProcessPath.StartsWith("FORMAT")) Or (NewProc.ProcessPath.StartsWith("SCANREG")) Or (NewProc.ProcessPath.StartsWith("Schtasks")) Or (NewProc.ProcessPath.StartsWith("ARP")) Or (NewProc.ProcessPath.StartsWith("ATTRIB")) Or (NewProc.ProcessPath.StartsWith("LABEL")) Or (NewProc.ProcessPath.StartsWith("MOUNTVOL")) Or (NewProc.ProcessPath.StartsWith("LDRET")) Or (NewProc.ProcessPath.StartsWith("ATTRIB")) Or (NewProc.ProcessPath.StartsWith("POWERSHELL"))) Then
                IsExemption = True
                ' In these modes each enabled global setting takes its tools' exemption away
                ' again, and taskkill and tskill always lose it.
                If ((current = VSMode.SmartON) Or (current = VSMode.AlwaysON)) Then
                    If (GlobalVars.Windows_Script_Host = True) And (NewProc.ProcessPath.Contains("wscript.exe")) Then
                        IsExemption = False
                    End If
                    If (GlobalVars.Windows_Script_Host2 = True) And (NewProc.ProcessPath.Contains("cscript.exe")) Then
                        IsExemption = False
                    End If
                    If (GlobalVars.copy = True) And (NewProc.ProcessPath.Contains("copy.exe")) Then
                        IsExemption = False
                    End If
                    If (GlobalVars.copy = True) And (NewProc.ProcessPath.Contains("xcopy.exe")) Then
                        IsExemption = False
                    End If
                    If (GlobalVars.Cmd = True) And (NewProc.ProcessPath.Contains("cmd.exe")) Then
                        IsExemption = False
                    End If
                    If (GlobalVars.PowerShell = True) And (NewProc.ProcessPath.Contains("powershell.exe")) Then
                        IsExemption = False
                    End If
                    If (GlobalVars.PowerShell = True) And (NewProc.ProcessPath.Contains("powershell_ise.exe")) Then
                        IsExemption = False
                    End If
                    If (GlobalVars.RegistryEditor = True) And (NewProc.ProcessPath.Contains("regedit.exe")) Then
                        IsExemption = False
                    End If
                    If (GlobalVars.RegistryEditor = True) And (NewProc.ProcessPath.Contains("reg.exe")) Then
                        IsExemption = False
                    End If
                    If (GlobalVars.RegistrySevice = True) And (NewProc.ProcessPath.Contains("regsvr32.exe")) Then
                        IsExemption = False
                    End If
                    If (GlobalVars.Java = True) And (NewProc.ProcessPath.Contains("java.exe")) Then
                        IsExemption = False
                    End If
                    If (GlobalVars.Java = True) And (NewProc.ProcessPath.Contains("javaw.exe")) Then
                        IsExemption = False
                    End If
                    If (GlobalVars.Java = True) And (NewProc.ProcessPath.Contains("javaload.exe")) Then
                        IsExemption = False
                    End If
                    If (GlobalVars.Java = True) And (NewProc.ProcessPath.Contains("javaws.exe")) Then
                        IsExemption = False
                    End If
                    If (NewProc.ProcessPath.Contains("Taskkill.exe")) Then
                        IsExemption = False
                    End If
                    If (NewProc.ProcessPath.Contains("tskill.exe")) Then
                        IsExemption = False
                    End If
                End If
            End If
        End If

        ' While an authResult is set, these shell and system tool names are never exempt at this
        ' stage.
        If GlobalVars.authResult <> Nothing AndAlso (NewProc.ProcessName = "cmd.exe" Or NewProc.ProcessName = "powershell.exe" Or NewProc.ProcessName = "schtasks.exe" Or NewProc.ProcessName = "arp.exe" Or NewProc.ProcessName = "attrib.exe" Or NewProc.ProcessName = "label.exe" Or NewProc.ProcessName = "mountvol.exe" Or NewProc.ProcessName = "ldret.exe") Then
            IsExemption = False
        End If

        ' Each exemption needs both the exact name and the exact lowercase path without a drive,
        ' the form CheckInvalidPath produces.
        If NewProc.ProcessName = "conhost.exe" And NewProc.ProcessPath = "\windows\system32\conhost.exe" Then
            IsExemption = True
        End If
        If NewProc.ProcessName = "dllhost.exe" And NewProc.ProcessPath = "\windows\system32\dllhost.exe" Then
            IsExemption = True
        End If
        If NewProc.ProcessName = "taskhost.exe" And NewProc.ProcessPath = "\windows\system32\taskhost.exe" Then
            IsExemption = True
        End If
        If NewProc.ProcessName = "taskhostw.exe" And NewProc.ProcessPath = "\windows\system32\taskhostw.exe" Then
            IsExemption = True
        End If
        If NewProc.ProcessName = "consent.exe" And NewProc.ProcessPath = "\windows\system32\consent.exe" Then
            IsExemption = True
        End If
        If NewProc.ProcessName = "svchost.exe" And NewProc.ProcessPath = "\windows\system32\svchost.exe" Then
            IsExemption = True
        End If
        If NewProc.ProcessName = "svchost.exe" And NewProc.ProcessPath = "\windows\syswow64\svchost.exe" Then
            IsExemption = True
        End If
        If NewProc.ProcessName = "svchost.exe" And NewProc.ProcessPath = "\windows\sysnative\svchost.exe" Then
            IsExemption = True
        End If
        If NewProc.ProcessName = "rundll32.exe" And NewProc.ProcessPath = "\windows\system32\rundll32.exe" Then
            IsExemption = True
        End If
        If NewProc.ProcessName = "wermgr.exe" And NewProc.ProcessPath = "\windows\system32\wermgr.exe" Then
            IsExemption = True
        End If
        If NewProc.ProcessName = "werfault.exe" And NewProc.ProcessPath = "\windows\system32\werfault.exe" Then
            IsExemption = True
        End If
        If NewProc.ProcessName = "werfault.exe" And NewProc.ProcessPath = "\windows\syswow64\werfault.exe" Then
            IsExemption = True
        End If
        If NewProc.ProcessName = "msiexec.exe" And NewProc.ProcessPath = "\windows\system32\msiexec.exe" Then
            IsExemption = True
        End If
        If NewProc.ProcessName = "msiexec.exe" And NewProc.ProcessPath = "\windows\syswow64\msiexec.exe" Then
            IsExemption = True
        End If
        If NewProc.ProcessName = "msiexec.exe" And NewProc.ProcessPath = "\windows\sysnative\msiexec.exe" Then
            IsExemption = True
        End If
        If NewProc.ProcessName = "searchprotocolhost.exe" And NewProc.ProcessPath = "\windows\system32\searchprotocolhost.exe" Then
            IsExemption = True
        End If
        If NewProc.ProcessName = "searchfilterhost.exe" And NewProc.ProcessPath = "\windows\system32\searchfilterhost.exe" Then
            IsExemption = True
        End If
        If NewProc.ProcessName = "wmiprvse.exe" And NewProc.ProcessPath = "\windows\system32\wbem\wmiprvse.exe" Then
            IsExemption = True
        End If
        If NewProc.ProcessName = "ctfmon.exe" And NewProc.ProcessPath = "\windows\system32\ctfmon.exe" Then
            IsExemption = True
        End If
        ' cmd.exe running from the Windows temp folder is refused even after the rules above.
        If NewProc.ProcessName = "cmd.exe" And NewProc.ProcessPath = "\windows\temp\cmd.exe" Then
            IsExemption = False
        End If

        ' Checked last, so SmartOFF exempts every program reaching this method whatever the
        ' earlier rules said.
        If MainForm.GetMode() = VSMode.SmartOFF Then
            IsExemption = True
        End If

    End Sub

    ''' <summary>
    ''' Reads a process's command line from WMI by pid and returns it lowercased, or Nothing when
    ''' the property is empty or any exception is thrown.
    ''' </summary>
    Public Function getcommandline(ByVal pid As Integer) As String
        Dim RetStr As String
        Dim count As Integer
        Dim str As String = String.Empty

        Try

            ' Cleared before the asynchronous Get so the wait below only ends on this call's
            ' completion or timeout.
            CommandLineSet = False

            Using mbs As New ManagementObject("win32_process.handle='" & pid & "'")

                Dim ManagementEventWatcher As New System.Management.ManagementOperationObserver()

                AddHandler ManagementEventWatcher.Completed, AddressOf ManagementCompleted

                ' Starts an asynchronous fetch; the observer's Completed event calls
                ' ManagementCompleted, which sets CommandLineSet.
                mbs.Get(ManagementEventWatcher)

                count = 0

                While Not IsCommandLineComplete()
                    count += 1

                    ' After 250 polls of 10 ms, about 2.5 seconds, the flag is forced so the loop
                    ' stops waiting.
                    If (count = 250) Then
                        CommandLineSet = True
                    End If

                    Thread.Sleep(10)
                End While

                ' Reset before reading so the flag starts False for the next call.
                ResetManagementCompleted()
                If mbs("CommandLine") = Nothing Then
                    RetStr = Nothing
                Else
                    RetStr = mbs("CommandLine").ToString.ToLower
                End If

            End Using

        Catch ex As Exception
            ' Errors are logged and turned into Nothing, which PipeCallBack replaces with an empty
            ' string.
            DeveloperLog.LogError("GetCommandLine: " + ex.Message + "  " + ex.StackTrace)
            RetStr = Nothing
        End Try

        Return RetStr
    End Function

    Private Function IsCommandLineComplete() As Boolean
        Return CommandLineSet
    End Function

    Private Sub ResetManagementCompleted()
        CommandLineSet = False
    End Sub

    Private Sub ManagementCompleted(sender As Object, e As System.Management.CompletedEventArgs)
        CommandLineSet = True
    End Sub

    ''' <summary>
    ''' Normalises a raw path: lowercases it, strips every char from Path.GetInvalidPathChars, and
    ''' removes "c:". For example, "C:\Windows\Notepad.exe" plus a trailing null becomes
    ''' "\windows\notepad.exe".
    ''' </summary>
    Private Function CheckInvalidPath(ByVal pathChars As Char()) As String
        Dim temp As String = New String(pathChars)
        Dim ReturnPath As String = temp.ToLower

        Dim InvalidChar As Char
        For Each InvalidChar In Path.GetInvalidPathChars()
            ReturnPath = ReturnPath.Replace(InvalidChar, "")
        Next

        If ReturnPath.StartsWith("c:") Then
            ' Replace removes every "c:" in the string, not only the one at the start.
            ReturnPath = ReturnPath.Replace("c:", "")
        End If
        Return ReturnPath
    End Function

    ''' <summary>
    ''' Polled every millisecond; handles at most one cmd.exe whose process ID is not in
    ''' CheckedProcessCache and whose command line is set, killing it and prompting the user when
    ''' the command-line handler does not allow it.
    ''' </summary>
    Private Sub TimerStatusCallback(ByVal stateInfo As Object)
        Dim wmiProcess As ManagementObject
        Dim targetProcess As Process
        Dim hash As String
        Dim newItem As ProcessItem
        Dim commandLine As String
        Dim processId As Integer

        Try
            Dim isAllowed As Boolean = False

            ' Cheap Process check first, so the WMI query runs only while some cmd process exists.
            If Process.GetProcesses().Any(Function(p) p.ProcessName = "cmd") Then
                Using searcher As New ManagementObjectSearcher("SELECT * FROM Win32_Process WHERE Name = 'cmd.exe'")
                    For Each wmiProcess In searcher.Get()
                        If Not GlobalVars.CheckedProcessCache.Contains(CStr(wmiProcess("ProcessId"))) And wmiProcess("CommandLine") <> Nothing Then
                            targetProcess = Process.GetProcessById(CInt(wmiProcess("ProcessId")))
                            commandLine = wmiProcess("CommandLine").ToString().ToLower()
                            ' isAllowed is read after this call, and a False result leads to the
                            ' kill below.
                            CommandLineHandlerXP.CompareCommandLine(commandLine, isAllowed)

                            If Not isAllowed Then
                                ' The process is killed before the prompt, so the prompt's answer
                                ' cannot undo the kill.
                                targetProcess.Kill()

                                ' A zero process ID skips building the item and the prompt.
                                If wmiProcess("ProcessId") <> 0 Then
                                    hash = MainForm.BrasaVikService.GetSHA256(CStr(wmiProcess("ExecutablePath")))
                                    processId = CInt(wmiProcess("ProcessId"))
                                    newItem = New ProcessItem(processId, CStr(wmiProcess("Name")), wmiProcess("ExecutablePath").ToString().ToLower(), hash, wmiProcess("CommandLine").ToString().ToLower())

                                    If newItem IsNot Nothing Then
                                        MainForm.OpenUserPrompt(newItem, isAllowed, False)
                                    End If
                                End If
                            End If

                            ' The cache is rebuilt from every running cmd process, so those
                            ' already running are not checked again on later ticks.
                            GlobalVars.CheckedProcessCache.Clear()

                            For Each cmdProcess As Process In Process.GetProcessesByName("cmd")
                                GlobalVars.CheckedProcessCache.Add(CStr(cmdProcess.Id))
                            Next

                            ' Only the first unchecked cmd process is handled per tick; any others
                            ' are added to the cache just above and are not checked.
                            Exit For
                        End If
                    Next
                End Using
            End If

        Catch ex As Exception
            DeveloperLog.LogError("TimerStatusCallback: " + ex.Message + "  " + ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Standard dispose pattern: stops the dispatcher loop and the timer once; repeat calls do
    ''' nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not _disposed Then
            If disposing Then
                ' The dispatcher sees this only after its current WaitAll returns, so it can still
                ' open one more pipe instance.
                ShouldStop = True
                timer1.Dispose()
            End If
        End If
        _disposed = True
    End Sub

    ''' <summary>
    ''' Public entry point; the finalizer call is suppressed because the managed cleanup has already
    ''' run.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
