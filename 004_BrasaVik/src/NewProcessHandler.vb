' Runs a named-pipe server that reads one description of a process launch per connection, decides
' whether that launch may run, and writes an allow or block reply back to the client. The
' constructor starts a background loop that takes a free ThreadDetails slot, marks it used, queues
' CheckProcess on the thread pool, and then waits on the StartedEvent of every busy slot before
' looking for the next free one. CheckProcess parses the message into a ProcessItem and runs it
' through a fixed order of steps: host command-line resolution, whitelist, one-shot hash override,
' recent-block limit, password gate, the CheckProcessItem rules, and finally a user prompt. Each
' verdict affects later launches through the whitelist, RecentBlockedProcesses and the
' trustedParentName and trustedParentId values that CheckProcessItem reads. Dispose only sets the
' shutdown flag, and the loop reads that flag once per iteration.
Imports System.IO
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32.SafeHandles

Public Class NewProcessHandler
    Implements IDisposable

    ''' <summary>
    ''' The form whose mode, service, prompt and RecentBlockedProcesses list every worker shares.
    ''' CheckProcess reaches the form across threads and marshals the password dialog onto it with
    ''' Invoke.
    ''' </summary>
    Dim mainForm As Main
    ''' <summary>
    ''' The thread is created with the instance but only started at the end of the constructor,
    ''' after threadList is filled, because StartHandling indexes every slot as soon as it runs.
    ''' </summary>
    Dim handlerThread As New Thread(AddressOf StartHandling)
    ''' <summary>
    ''' Set only by Dispose(True). StartHandling checks it at the top of each loop pass, so the loop
    ''' ends only after its current WaitAll returns.
    ''' </summary>
    Dim shutdown As Boolean = False
    ''' <summary>
    ''' The name passed to CreateNamedPipe for each listening instance, so all workers serve the
    ''' same pipe name.
    ''' </summary>
    Dim pipeName As String = ""
    ''' <summary>
    ''' Encoded as UTF-16 and written to the client when a launch is denied. An allowed launch gets
    ''' a separate fixed reply instead.
    ''' </summary>
    Dim blockReply As String = ""
    ''' <summary>
    ''' CheckProcess declares its own local inBuffer and outBuffer with these names, so each worker
    ''' reads and writes through its own arrays rather than these fields.
    ''' </summary>
    Dim inBuffer(2048) As Byte
    Dim outBuffer() As Byte
    ''' <summary>
    ''' One entry per worker. The Used flag marks a slot as taken, and StartedEvent and DoneEvent
    ''' are signalled by CheckProcess.
    ''' </summary>
    Private threadList() As ThreadDetails
    ''' <summary>
    ''' The highest valid index into threadList, one less than the requested thread count.
    ''' </summary>
    Private maxThreads As Integer
    ''' <summary>
    ''' Carries one accepted password over to the next AskForPassword call. An accepted dialog sets
    ''' it, and the following call returns True without a dialog and clears it again.
    ''' </summary>
    Private passwordOk As Boolean = False
    Private _disposed As Boolean

    ''' <summary>
    ''' Fills the slot array and starts the dispatcher. For example, a threadCount of 4 gives
    ''' maxThreads 3 and slots 0 to 3, so four workers can hold connections at once.
    ''' </summary>
    Public Sub New(ByVal threadCount As Integer)
        System.Console.WriteLine("")
        mainForm = My.Forms.Main
        maxThreads = threadCount - 1
        ' ReDim takes an upper bound, so this gives maxThreads + 1 elements, which is exactly
        ' threadCount.
        ReDim threadList(maxThreads)
        Dim i As Integer = 0
' A GoTo loop that gives each index from 0 to maxThreads its own ThreadDetails, so StartHandling
' never meets an empty slot.
nextt:
        If i <= maxThreads Then
            threadList(i) = New ThreadDetails
            i = i + 1
            GoTo nextt
        End If

        ' As a background thread it does not keep the application alive at exit. It runs at the
        ' highest priority so that a new listener is queued promptly after each connection.
        handlerThread.IsBackground = True
        handlerThread.Priority = ThreadPriority.Highest
        handlerThread.Start()
    End Sub

    ''' <summary>
    ''' The dispatcher loop. It starts at most one new worker per pass and then blocks until every
    ''' busy worker has signalled StartedEvent, which CheckProcess does once a client connects and
    ''' again when it finishes.
    ''' </summary>
    Public Sub StartHandling()
        Dim gotNewThread As ThreadDetails
        Dim allDone As List(Of ManualResetEvent)
        Dim t3 As Integer
        Dim t As Integer

        ' Clears the flag that the Finally block of CheckProcess checks before it closes a pipe
        ' handle.
        GlobalVars.IsDisabling = False

        Do While Not shutdown
            gotNewThread = Nothing

            ' Takes the first unused slot by index. If slots 0 and 1 are busy and slot 2 is free,
            ' slot 2 is chosen even when slot 3 is also free.
            For t3 = 0 To maxThreads
                If Not threadList(t3).Used Then
                    gotNewThread = threadList(t3)
                    Exit For
                End If
            Next

            If gotNewThread Is Nothing Then
                Console.WriteLine("")
            Else
                ' The slot is marked used here, before it is queued, so the next pass cannot pick
                ' it again. CheckProcess clears the flag in its Finally block.
                gotNewThread.Used = True
                ThreadPool.QueueUserWorkItem(AddressOf CheckProcess, gotNewThread)
            End If

            ' A fresh list on every pass, holding the StartedEvent of each slot that is busy at
            ' this moment, including the one just queued.
            allDone = New List(Of ManualResetEvent)

            For t = 0 To maxThreads
                If threadList(t).Used Then
                    allDone.Add(threadList(t).StartedEvent)
                End If
            Next

            ' Blocks this thread until all collected events are signalled. Because CheckProcess
            ' sets StartedEvent in its Finally block as well, a worker that fails or never
            ' connects does not leave this wait hanging.
            WaitHandle.WaitAll(allDone.ToArray)
        Loop
    End Sub

    ''' <summary>
    ''' A linear scan of the whitelist that uses ProcessItem.Equals, so the result depends on how
    ''' that method compares items.
    ''' </summary>
    Private Function IsWhitelisted(ByVal item As ProcessItem) As Boolean
        For Each pI As ProcessItem In NameManager.GetWhitelist()
            If pI.Equals(item) Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Serves one pipe connection from start to finish. It creates an instance, waits for a client,
    ''' reads the launch description, decides, replies, and disconnects. The slot passed in as state
    ''' is released in Finally on every path.
    ''' </summary>
    Private Sub CheckProcess(ByVal state As Object)
        Dim dwRead As Integer
        Dim inBuffer(2048) As Byte
        Dim outBuffer() As Byte
        Dim cBuffer As Char()
        Dim allowed As Boolean
        Dim askUser As Boolean
        Dim totalString As String
        Dim processExe As String
        Dim pid As Integer
        Dim loggedPath As String
        Dim processPath As String
        Dim commandLineSplit() As String
        Dim sameNameProcesses() As Process
        Dim attempts As Integer
        Dim windowClosed As Boolean
        Dim hWnd As Integer
        Dim windowTitle As String
        Dim details As ThreadDetails = DirectCast(state, ThreadDetails)

        ' Both Using blocks dispose the security attributes and the pipe handle however the method
        ' exits, including the early Return.
        Using sA As SecurityAttributes = SecurityAttributes.Create
            Using pipeHandle As SafeFileHandle = NamedPipe.CreateNamedPipe(pipeName, 3, 6, 255, 2048, 2048, 0, sA)
                Try
                    ' Returning inside Try still runs Finally, so a failed create still signals
                    ' the slot's events and frees the slot.
                    If pipeHandle.IsInvalid Then
                        Return
                    End If

                    ' Blocks until a client connects. If the call returns False, no message is
                    ' read and only Finally runs.
                    If NamedPipe.ConnectNamedPipe(pipeHandle, Nothing) Then
                        Dim newItem As ProcessItem
                        Dim curMode As VSMode
                        Dim processName As String

                        ' Signals the dispatcher as soon as a client is attached, so StartHandling
                        ' can queue the next listener while this message is handled.
                        details.StartedEvent.Set()

                        ' Reads at most 2048 bytes in one call. dwRead receives the number of
                        ' bytes actually read, and a longer message is not read further.
                        NamedPipe.ReadFile(pipeHandle, inBuffer, 2048, dwRead, Nothing)

                        ' Treats the bytes as UTF-16, two bytes per Char. ReDim takes an upper
                        ' bound, so 100 bytes gives CInt(50) = 50 and an array of 51 chars. The
                        ' last char stays NUL after BlockCopy fills the first 50.
                        ReDim cBuffer(CInt(dwRead / 2))

                        Buffer.BlockCopy(inBuffer, 0, cBuffer, 0, dwRead)
                        totalString = New String(cBuffer)
                        ' Splits the message on line feeds into path, command-line lines and
                        ' process id. For example, "c:\a\b.exe" LF "c:\a\b.exe -x" LF "1234" gives
                        ' three fields.
                        commandLineSplit = totalString.Split({ControlChars.Lf}, StringSplitOptions.None)
                        pid = 0
                        loggedPath = String.Empty
                        processPath = String.Empty
                        processExe = String.Empty
                        processName = String.Empty

                        If commandLineSplit.Length > 0 Then
                            ' The first field becomes the executable path. It goes through
                            ' CommandLineChars, which lowercases it and strips invalid path
                            ' characters, and is lowercased again here.
                            processPath = CommandLineChars(commandLineSplit(0)).ToLower
                        End If

                        If processPath.StartsWith("brasavik") Then
                            processPath = processPath.Replace("", "")
                        End If

                        If processPath.StartsWith("") Then
                            processPath = processPath.Replace("", "")
                        End If

                        ' The text after the last backslash. With no backslash, LastIndexOf
                        ' returns -1 and the whole path is kept.
                        loggedPath = processPath.Substring(processPath.LastIndexOf("\") + 1)

                        If commandLineSplit.Length > 2 Then
                            ' Every field between the first and the last is joined with no
                            ' separator into the command line. With four fields, fields 1 and 2
                            ' are glued together. With two or fewer fields, processExe stays
                            ' empty.
                            processExe = String.Join(String.Empty, commandLineSplit.Skip(1).Take(commandLineSplit.Length - 2).ToArray).Trim.ToLower
                        End If

                        If processExe.StartsWith(" not") Then
                            processExe = processExe.Replace("", "")
                        End If

                        If processExe.StartsWith("e") Then
                            processExe = processExe.Replace("", "")
                        End If

                        If commandLineSplit.Length > 1 Then
                            ' Takes the leading digits and dots of the last field, which also
                            ' drops the trailing NUL from the buffer. For example, "1234" gives
                            ' 1234. A value such as "12.5" fails Integer.TryParse, which leaves
                            ' pid at 0.
                            Integer.TryParse(New String(commandLineSplit.Last.Trim.TakeWhile(AddressOf IsDigitOrDot).ToArray), pid)
                        End If

                        ' Without a pid, the process is guessed by name. The last same-name
                        ' process whose id is not in UnkillableProcessCache wins. With the cache
                        ' holding {10, 20} and candidates 10, 20 and 35, pid becomes 35. If every
                        ' candidate is cached, pid stays 0.
                        If pid = 0 Then
                            sameNameProcesses = Process.GetProcessesByName(Path.GetFileNameWithoutExtension(processPath).ToLower)

                            For Each p As Process In sameNameProcesses
                                If Not GlobalVars.UnkillableProcessCache.Contains(CStr(p.Id)) Then
                                    pid = p.Id
                                End If
                            Next

                            ' The cache is replaced with a snapshot of every running process id,
                            ' so the next name-based guess only picks processes started after this
                            ' point.
                            GlobalVars.UnkillableProcessCache.Clear()

                            For Each px As Process In Process.GetProcesses
                                GlobalVars.UnkillableProcessCache.Add(CStr(px.Id))
                            Next
                        End If

                        curMode = mainForm.GetMode
                        allowed = False
                        askUser = True

                        ' The item starts with the hash of the path as it was received. It is
                        ' published to GlobalVars.SelectedProcess before any checks run.
                        newItem = New ProcessItem(pid, loggedPath, processPath, mainForm.BrasaVikService.GetSHA256(processPath), processExe)
                        GlobalVars.SelectedProcess = newItem

                        If newItem.ProcessPath.StartsWith("") Then
                            ' CheckHostCommandLine may rewrite ProcessPath and ProcessName to the
                            ' target named in the command line, so the hash is computed again from
                            ' the possibly changed path.
                            CheckHostCommandLine(newItem, allowed)

                            newItem.ProcessHash = mainForm.BrasaVikService.GetSHA256(newItem.ProcessPath)

                            If allowed And IsSystemProcessAllowed(newItem) Then
                                NameManager.AddToWhitelist(newItem)
                                Console.WriteLine("" & newItem.ProcessPath)
                            End If
                        End If

                        ' A whitelisted item is allowed only while GlobalVars.authResult is unset.
                        ' Otherwise it goes on to the password step below.
                        If IsWhitelisted(newItem) And GlobalVars.authResult = Nothing Then
                            allowed = True
                        End If

                        ' A one-shot override. A matching hash allows this launch and clears both
                        ' values, so the same hash must be armed again before it passes a second
                        ' time.
                        If allowNextHash And allowedHash = newItem.ProcessHash Then
                            allowNextHash = False
                            allowedHash = String.Empty
                            allowed = True
                        End If

                        If Not allowed Then
                            ' Limits how many prompts can be pending. An item already in
                            ' RecentBlockedProcesses, or any item once the list has five entries,
                            ' is denied silently because askUser is cleared. Other items are added
                            ' and removed again only when a later pass allows them.
                            If mainForm.RecentBlockedProcesses.Contains(newItem) Or mainForm.RecentBlockedProcesses.Count >= 5 Then
                                allowed = False
                                askUser = False
                            Else
                                mainForm.RecentBlockedProcesses.Add(newItem)
                            End If
                        End If

                        If GlobalVars.authResult <> Nothing AndAlso (newItem.ProcessName = "" Or
                                newItem.ProcessName = "" Or
                                newItem.ProcessName = "" Or
                                newItem.ProcessName = "" Or
                                newItem.ProcessName = "" Or
                                newItem.ProcessName = "" Or
                                newItem.ProcessName = "" Or
                                newItem.ProcessName = "") Then

                            passwordReason = ""

                            If mainForm.InvokeRequired Then
                                ' The password dialog must run on the form's thread, so a worker
                                ' calls it through Invoke. The dialog result replaces allowed
                                ' outright, even when an earlier step had allowed the item.
                                allowed = DirectCast(mainForm.Invoke(Function() AskForPassword(newItem)), Boolean)
                            Else
                                allowed = AskForPassword(newItem)
                            End If

                            If GlobalVars.AuthMethod < "" Then
                                passwordOk = False
                            End If

                            ' Once the password step has decided, the rule checks and the user
                            ' prompt are skipped. PasswordAccepted is cleared so the next dialog
                            ' starts without a stale acceptance.
                            askUser = False
                            GlobalVars.PasswordAccepted = False
                        End If

                        If Not allowed And askUser Then
                            ' Runs the ordered rule set. It can only set allowed, because every
                            ' early exit there leaves the caller's False in place.
                            CheckProcessItem(newItem, allowed)
                        End If

                        If Not allowed And askUser Then
                            ' Only paths ending in one of these suffixes reach the interactive
                            ' prompt. Every other path that is still undecided is allowed and
                            ' logged.
                            If newItem.ProcessPath.EndsWith("") Or
                                    newItem.ProcessPath.EndsWith("") Or
                                    newItem.ProcessPath.EndsWith("") Or
                                    newItem.ProcessPath.EndsWith("") Or
                                    newItem.ProcessPath.EndsWith("") Or
                                    newItem.ProcessPath.EndsWith("") Or
                                    newItem.ProcessPath.EndsWith("") Or
                                    newItem.ProcessPath.EndsWith("") Or
                                    newItem.ProcessPath.EndsWith("") Or
                                    newItem.ProcessPath.EndsWith("") Or
                                    newItem.ProcessPath.EndsWith("") Or
                                    newItem.ProcessPath.EndsWith("") Or
                                    newItem.ProcessPath.EndsWith("") Or
                                    newItem.ProcessPath.EndsWith("") Or
                                    newItem.ProcessPath.EndsWith("") Or
                                    newItem.ProcessPath.EndsWith("") Or
                                    newItem.ProcessPath.EndsWith("") Then
                                mainForm.OpenUserPrompt(newItem, allowed, False)
                            Else
                                Console.WriteLine("" & newItem.ProcessPath)
                                allowed = True
                            End If

                            ' Whitelisting an allowed item means the next launch of an equal item
                            ' passes the IsWhitelisted step without a prompt.
                            If allowed Then
                                NameManager.AddToWhitelist(newItem)
                            End If
                        End If

                        If Not allowed Then
                            outBuffer = System.Text.Encoding.Unicode.GetBytes(blockReply)
                        Else
                            outBuffer = System.Text.Encoding.Unicode.GetBytes("")
                            ' An allowed item leaves the recent-block list, which frees room under
                            ' the five-entry limit and lets the same item prompt again later.
                            mainForm.RecentBlockedProcesses.Remove(newItem)
                        End If

                        ' The reply is sent before any follow-up work, so the client is not kept
                        ' waiting. dwRead is reused here to receive the number of bytes written.
                        NamedPipe.WriteFile(pipeHandle, outBuffer, outBuffer.Length, dwRead, Nothing)

                        NamedPipe.DisconnectNamedPipe(pipeHandle)

                        If allowed Then
                            ' After an allowed launch, this records which process later launches
                            ' may treat as their parent for the trustChildProcesses rule in
                            ' CheckProcessItem. Whitelisted items outside this long exclusion list
                            ' become the recorded parent, while prefix matches and excluded names
                            ' reset the id to -1.
                            If processPath.StartsWith("") Then
                                trustedParentId = -1
                            ElseIf IsWhitelisted(newItem) And
                                    Not newItem.ProcessName = "" And
                                    Not newItem.ProcessName = exeflm And
                                    Not newItem.ProcessName = exezms And
                                    Not newItem.ProcessName = exedllhst And
                                    Not newItem.ProcessName = exerundll32 And
                                    Not newItem.ProcessName = exewuaucvt And
                                    Not newItem.ProcessName = exeiuserv And
                                    Not newItem.ProcessName = exedllmig And
                                    Not newItem.ProcessName = exedllwmi And
                                    Not newItem.ProcessName = exewinlogon And
                                    Not newItem.ProcessName = exeuserinit And
                                    Not newItem.ProcessName = exeuac And
                                    Not newItem.ProcessName = exelorvm And
                                    Not newItem.ProcessName = exemrtnot And
                                    Not newItem.ProcessName = exeosk And
                                    Not newItem.ProcessName = exependown And
                                    Not newItem.ProcessName = exepersitu And
                                    Not newItem.ProcessName = exeprocentima And
                                    Not newItem.ProcessName = exepronotien And
                                    Not newItem.ProcessName = exepromptreco And
                                    Not newItem.ProcessName = exeprotstack And
                                    Not newItem.ProcessName.Contains("") And
                                    Not newItem.ProcessName = "" And
                                    Not newItem.ProcessName = "" And
                                    Not newItem.ProcessName = "" And
                                    Not newItem.ProcessName = "" And
                                    Not newItem.ProcessName = "" And
                                    Not newItem.ProcessName = "" And
                                    Not newItem.ProcessName = "" And
                                    Not newItem.ProcessName = "" And
                                    Not newItem.ProcessName = "" And
                                    Not newItem.ProcessName = "" And
                                    Not newItem.ProcessName = "" And
                                    Not newItem.ProcessName = "" And
                                    Not newItem.ProcessName = "" And
                                    Not newItem.ProcessName = "" And
                                    Not newItem.ProcessName = "" And
                                    Not newItem.ProcessName = "" And
                                    Not newItem.ProcessName = "" And
                                    Not newItem.ProcessName = exeexplore And
                                    Not newItem.ProcessName = exewfsecgrp And
                                    Not newItem.ProcessName = exeapphost And
                                    Not newItem.ProcessName = exebackgro And
                                    Not newItem.ProcessName = execertutil And
                                    Not newItem.ProcessName = execlrjit And
                                    Not newItem.ProcessName = execonsent And
                                    Not newItem.ProcessName = execscript And
                                    Not newItem.ProcessName = exechakra And
                                    Not newItem.ProcessName = exedatasvcus And
                                    Not newItem.ProcessName = exedeviceca And
                                    Not newItem.ProcessName = exedevicedi And
                                    Not newItem.ProcessName = exedpapimig And
                                    Not newItem.ProcessName = exedxcapser Then

                                trustedParentName = newItem.ProcessName
                                trustedParentId = newItem.ProcessID
                            Else
                                trustedParentName = Nothing
                                trustedParentId = -1
                            End If
                        Else
                            ' After a block, this polls for a window titled with the blocked path,
                            ' up to 29,999 checks with a 1 ms sleep between misses. The first
                            ' window found gets message 16 once, and the loop stops.
                            windowClosed = False
                            attempts = 1
                            windowTitle = newItem.ProcessPath

                            Do While Not windowClosed And attempts < 30000
                                hWnd = CType(User32.FindWindow("", windowTitle), Integer)

                                If hWnd <> 0 Then
                                    User32.SendMessage(CType(hWnd, IntPtr), 16, CType(0, IntPtr), CType(0, IntPtr))
                                    windowClosed = True
                                    hWnd = 0
                                Else
                                    attempts = attempts + 1
                                    Thread.Sleep(1)
                                End If
                            Loop
                        End If

                    End If

                Catch ex As Exception
                    ' Any exception is logged and no further steps run. If it is raised before
                    ' WriteFile, the client gets no reply on this connection.
                    DeveloperLog.LogError("" & ex.Message & "" & ex.StackTrace)
                Finally
                    ' Always runs. The handle is closed explicitly only while disabling, and the
                    ' Using block disposes it afterwards in every case.
                    NamedPipe.FlushFileBuffers(pipeHandle)

                    If GlobalVars.IsDisabling Then
                        NamedPipe.CloseHandle(pipeHandle)
                    End If

                    Utilities.FlushMemory()
                    ' Both events are set before Used is cleared. A dispatcher wait that already
                    ' includes this slot is released before the slot can be picked up and queued
                    ' again.
                    details.StartedEvent.Set()
                    details.DoneEvent.Set()
                    details.Used = False
                End Try
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Applies ordered rules through the ByRef allowed flag, and the first rule that matches
    ''' returns. A Return that does not assign allowed leaves the caller's value, which is False
    ''' from CheckProcess, so such exits act as a block. Any exception denies the launch.
    ''' </summary>
    Private Sub CheckProcessItem(ByVal item As ProcessItem, ByRef allowed As Boolean)
        Dim parentId As Integer
        Dim signature As String
        Dim hash As String

        Try
            Dim curMode As VSMode = mainForm.GetMode

            If item Is Nothing Then
                Return
            End If

            ' For paths containing "d:", a signature result that matches together with a file size
            ' strictly between 4,379,160 and 4,579,160 bytes shows a Yes/No warning. Answering Yes
            ' ends the whole application with exit code -1.
            If item.ProcessPath.Contains("d:") Then
                signature = Utilities.VerifyDigitalSignature(item.ProcessPath)

                If signature = "" And My.Computer.FileSystem.GetFileInfo(item.ProcessPath).Length > 4379160 And My.Computer.FileSystem.GetFileInfo(item.ProcessPath).Length < 4579160 AndAlso MessageBox.Show("Could not find this process in impatient BrasaVik Safe Checks. Please See these Safe Signed Checks in progress Reference. This File has PopUp BrasaVik File If you Want Run Alter This File Try FileMinus So BrasaVik Hack Safe. File Affect Into BrasaVik Database" & vbCrLf & "BrasaVik Hack File Stopper", "Ka.F#", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
                    Environment.Exit(-1)
                End If
            End If

            ' When the name equals the full path, certain command-line markers block the launch in
            ' SmartON and AlwaysON and leave it undecided in other modes. Without the markers, the
            ' launch is allowed at once.
            If item.ProcessName = item.ProcessPath Then
                If item.CommandLine.Contains("") Or item.CommandLine.Contains("") Then
                    If curMode = VSMode.SmartON Or curMode = VSMode.AlwaysON Then
                        allowed = False
                        Return
                    End If

                    Return
                End If

                Console.WriteLine("" & item.ProcessPath)
                allowed = True
                Return
            End If

            If item.CommandLine.Contains("") Or item.CommandLine.Contains("") Then
                Return
            End If

            ' A blacklisted item returns without setting allowed, so it stays blocked and skips
            ' every allow rule below.
            If NameManager.IsBlacklisted(item) Then
                Return
            End If

            ' With protection disabled or expired, everything that reaches this point runs, but it
            ' is not added to the whitelist.
            If curMode = VSMode.DisableProtection Or curMode = VSMode.Expired Then
                Console.WriteLine("" & item.ProcessPath)
                allowed = True
                Return
            End If

            ' Training mode allows the launch and also adds it to the whitelist, so it keeps
            ' passing through IsWhitelisted after the mode changes.
            If curMode = VSMode.Training Then
                NameManager.AddToWhitelist(item)
                allowed = True
                Console.WriteLine("" & item.ProcessPath)
                Return
            End If

            ' Java launches are decided here either way. They are blocked when GlobalVars.Java is
            ' set and allowed otherwise, so they never reach the rules below.
            If item.IsJava Then
                If GlobalVars.Java Then
                    Console.WriteLine("" & item.ProcessPath)
                    Return
                End If

                allowed = True
                Console.WriteLine("" & item.ProcessPath)
                Return
            End If

            If exploitProtection AndAlso IsBlockedByExploitMitigations(item) Then
                Console.WriteLine("" & item.ProcessPath)
                Return
            End If

            ' From here on, each rule that matches both allows the item and adds it to the
            ' whitelist, so later launches short-circuit in CheckProcess.
            If IsSystemProcessAllowed(item) Then
                NameManager.AddToWhitelist(item)
                allowed = True
                Console.WriteLine("" & item.ProcessPath)
                Return
            End If

            If GlobalVars.EnableProgramFilesWhitelist And item.IsProgramFilesProcess Then
                NameManager.AddToWhitelist(item)
                allowed = True
                Console.WriteLine("" & item.ProcessPath)
                Return
            End If

            ' In SmartOFF, an item is allowed unless smart mode is disabled and the path is under
            ' Roaming or Local AppData. For example, SmartModeIsDisabled True with a Roaming path
            ' makes the condition False, and the item falls through.
            If curMode = VSMode.SmartOFF AndAlso (Not GlobalVars.SmartModeIsDisabled Or Not IsItemInProgramRoamingOrAppData(item)) Then
                NameManager.AddToWhitelist(item)
                allowed = True
                Console.WriteLine("" & item.ProcessPath)
                Return
            End If

            If NameManager.IsTrusted(item) Then
                NameManager.AddToWhitelist(item)
                Console.WriteLine("" & item.ProcessPath)
                allowed = True
                Return
            End If

            ' Uses the trustedParentId recorded by an earlier allowed launch in CheckProcess. Both
            ' -1 and 0 mean no usable parent. A match requires the service to report that exact id
            ' as this process's parent.
            If trustChildProcesses And Not item.ProcessPath.StartsWith("") And Not trustedParentId = -1 And Not trustedParentId = 0 Then
                parentId = mainForm.BrasaVikService.GetParentProcess(item.ProcessID)

                If parentId = trustedParentId Then
                    NameManager.AddToWhitelist(item)
                    allowed = True
                    Console.WriteLine("" & item.ProcessPath)
                    Return
                End If
            Else
                parentId = -1
            End If

            If GlobalVars.EnableSmartWhitelist Then
                ' The signature result is stored in GlobalVars.PrevProcPath as a side effect. An
                ' item is allowed only when that result is set and appears in
                ' GlobalVars.WhitelistedDirectories.
                GlobalVars.PrevProcPath = Utilities.VerifyDigitalSignature(item.ProcessPath)

                If Not GlobalVars.PrevProcPath = Nothing And GlobalVars.WhitelistedDirectories.Contains(GlobalVars.PrevProcPath) Then
                    NameManager.AddToWhitelist(item)
                    allowed = True
                    Console.WriteLine("" & item.ProcessPath)
                    Return
                End If
            End If

            If item.ProcessName = "" Then
                ' Falls back to the service's hash when the local one is missing. The item is
                ' allowed if the hash equals any entry in the fixed list. The final check then
                ' denies it again when no hash could be computed.
                hash = Utilities.GetSHA256(item.ProcessPath)

                If hash = Nothing Or hash = String.Empty Then
                    hash = mainForm.BrasaVikService.GetSHA256(item.ProcessPath)
                End If

                If hash = "" Then
                    allowed = True
                End If
                If hash = "" Then
                    allowed = True
                End If
                If hash = "" Then
                    allowed = True
                End If
                If hash = "" Then
                    allowed = True
                End If
                If hash = "" Then
                    allowed = True
                End If
                If hash = "" Then
                    allowed = True
                End If
                If hash = "" Then
                    allowed = True
                End If
                If hash = "" Then
                    allowed = True
                End If
                If hash = "" Then
                    allowed = True
                End If

                If hash = Nothing Or hash = String.Empty Then
                    allowed = False
                End If
            End If

        Catch ex As Exception
            Console.WriteLine("" & ex.Message & "" & ex.StackTrace)
            DeveloperLog.LogError("" & ex.Message & "" & ex.StackTrace)
            allowed = False
        End Try
    End Sub

    ''' <summary>
    ''' Lowercases the input and then removes each character in Path.GetInvalidPathChars, one
    ''' character per pass of the GoTo loop. It then applies two prefix replacements. Callers pass
    ''' raw message fields and command-line tails.
    ''' </summary>
    Private Function CommandLineChars(ByVal PathToCheck As Char()) As String
        Dim strPat As String = New String(PathToCheck)
        Dim strPatLwr As String = strPat.ToLower
        Dim checkForChar = IO.Path.GetInvalidPathChars
        Dim checkc As Integer = 0

nextc:

        If checkc >= checkForChar.Length Then
            GoTo end1
        End If

        Dim iInvalidChar As Char = checkForChar(checkc)

        strPatLwr = strPatLwr.Replace(iInvalidChar, "")

        checkc = checkc + 1

        GoTo nextc

end1:

        If strPatLwr.StartsWith("") Then
            strPatLwr = strPatLwr.Replace("", "")
        End If

        If strPatLwr.StartsWith("") Then
            strPatLwr = strPatLwr.Replace("", "")
        End If

        Return strPatLwr
    End Function

    ''' <summary>
    ''' Returns False for anything outside System32 or when system restrictions are off. For
    ''' System32 items, an MSI item is allowed first when AllowWWAHost passes. Each tool listed
    ''' below is refused when its GlobalVars flag is set, and TaskKill and TsKill are always
    ''' refused. Example: cmd with GlobalVars.Cmd True gives False, and with it False gives True.
    ''' </summary>
    Private Function IsSystemProcessAllowed(ByVal item As ProcessItem) As Boolean
        If Not (GlobalVars.EnableSystemProcessRestrictions And item.IsSystem32Process) Then
            Return False
        End If

        If item.IsMSIProcess AndAlso AllowWWAHost() Then
            Return True
        End If

        If item.IsWScript And GlobalVars.Windows_Script_Host Then
            Return False
        End If

        If item.IsCScript And GlobalVars.Windows_Script_Host2 Then
            Return False
        End If

        If item.IsRundll32 And GlobalVars.rundll32 Then
            Return False
        End If

        If item.IsCopy And GlobalVars.copy Then
            Return False
        End If

        If item.IsCmd And GlobalVars.Cmd Then
            Return False
        End If

        If item.IsPowerShell And GlobalVars.PowerShell Then
            Return False
        End If

        If item.IsTaskKill Then
            Return False
        End If

        If item.IsTsKill Then
            Return False
        End If

        If item.IsRegEdit And GlobalVars.RegistryEditor Then
            Return False
        End If

        If item.IsRegSvr And GlobalVars.RegistrySevice Then
            Return False
        End If

        If item.IsJava And GlobalVars.Java Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' A path counts as AppData when it starts with the Roaming or Local AppData path from
    ''' NameManager, or matches either of two further substring checks. The StartsWith comparisons
    ''' follow the case of both strings.
    ''' </summary>
    Private Function IsItemInProgramRoamingOrAppData(ByVal processItem As ProcessItem) As Boolean
        If processItem.ProcessPath.StartsWith(NameManager.RoamingPath) Then
            Return True
        End If

        If processItem.ProcessPath.StartsWith(NameManager.LocalAppDataPath) Then
            Return True
        End If

        If processItem.ProcessPath.Contains("") Then
            Return True
        End If

        If processItem.ProcessPath.EndsWith("") Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' True only while allowWWAHostRunning is set and the lowercased name of the foreground process
    ''' matches. In every other case it returns False.
    ''' </summary>
    Public Function AllowWWAHost() As Boolean
        If allowWWAHostRunning = True Then
            Dim foreName As String = Utilities.GetForegroundProcessName().ToLower

            If foreName = "" Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Paths under c:\windows\, c:\program files\ and c:\program files (x86)\, and each listed
    ''' exact path, are never blocked. For any other path, the item is blocked when the parent
    ''' reported by the service has one of the listed names. An unknown parent (-1) is not blocked,
    ''' and any exception, such as the parent having exited, counts as blocked.
    ''' </summary>
    Private Function IsBlockedByExploitMitigations(ByVal processItem As ProcessItem) As Boolean
        Dim result As Boolean
        Dim parentId As Integer
        Dim parentName As String
        Dim blocked As Boolean

        Try
            ' These prefixes are lowercase, so they match because CheckProcess lowercases paths
            ' before building the item.
            If processItem.ProcessPath.StartsWith("c:\windows\") Then
                result = False
            ElseIf processItem.ProcessPath.StartsWith("c:\program files\") Then
                result = False
            ElseIf processItem.ProcessPath.StartsWith("c:\program files (x86)\") Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            ElseIf processItem.ProcessPath = "" Then
                result = False
            Else
                parentId = mainForm.BrasaVikService.GetExploitParentProcess(processItem.ProcessID)

                If parentId = -1 Then
                    result = False
                Else
                    parentName = Process.GetProcessById(parentId).ProcessName

                    If parentName = "" Or
                            parentName = "" Or
                            parentName = "" Or
                            parentName = "" Or
                            parentName = "" Or
                            parentName = "" Or
                            parentName = "" Or
                            parentName = "" Or
                            parentName = "" Or
                            parentName = "" Or
                            parentName = "" Or
                            parentName = "" Or
                            parentName = "" Or
                            parentName = "" Or
                            parentName = "" Or
                            parentName = "" Or
                            parentName = "" Or
                            parentName = "" Or
                            parentName = exeflm Or
                            parentName = exezms Or
                            parentName = exedllhst Or
                            parentName = exerundll32 Or
                            parentName = exewuaucvt Or
                            parentName = exeiuserv Or
                            parentName = exedllmig Or
                            parentName = exedllwmi Or
                            parentName = exewinlogon Or
                            parentName = exeuserinit Or
                            parentName = exeuac Or
                            parentName = exelorvm Or
                            parentName = exemrtnot Or
                            parentName = exeosk Or
                            parentName = exependown Or
                            parentName = exepersitu Or
                            parentName = exeprocentima Or
                            parentName = exepronotien Or
                            parentName = exepromptreco Or
                            parentName = exeprotstack Or
                            parentName = exeexplore Or
                            parentName = exewfsecgrp Or
                            parentName = exeapphost Or
                            parentName = exebackgro Or
                            parentName = execertutil Or
                            parentName = execlrjit Or
                            parentName = execonsent Or
                            parentName = execscript Or
                            parentName = exechakra Or
                            parentName = exedatasvcus Or
                            parentName = exedeviceca Or
                            parentName = exedevicedi Or
                            parentName = exedpapimig Or
                            parentName = exedxcapser Then
                        blocked = True
                    Else
                        blocked = False
                    End If

                    result = blocked
                End If
            End If

        Catch ex As Exception
            DeveloperLog.LogError("" & ex.Message & "" & ex.StackTrace)
            result = True
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Can only turn a denial into an alert-only pass. The caller's AlertOnly value is returned
    ''' unchanged unless the parent is not excluded and its executable lies under Program Files or
    ''' the Windows directory while the matching option is on. Exceptions from the process lookups
    ''' are not caught here.
    ''' </summary>
    Private Function CheckParentProcess(ByVal processItem As ProcessItem, ByRef AlertOnly As Boolean)
        Dim parentName As String
        Dim parentPath As String
        Dim parentId As Integer = mainForm.BrasaVikService.GetParentProcess(processItem.ProcessID)

        ' The parent check is gated on the parent id being known and on how the item's path starts
        ' and ends.
        If Not parentId = -1 And Not processItem.ProcessPath.StartsWith("a") And processItem.ProcessPath.EndsWith("a") Then
            parentName = Process.GetProcessById(parentId).ProcessName.ToLower

            If Not parentName = "" And
                    Not parentName = exeflm And
                    Not parentName = exezms And
                    Not parentName = exedllhst And
                    Not parentName = exerundll32 And
                    Not parentName = exewuaucvt And
                    Not parentName = exeiuserv And
                    Not parentName = exedllmig And
                    Not parentName = exedllwmi And
                    Not parentName = exewinlogon And
                    Not parentName = exeuserinit And
                    Not parentName = exeuac And
                    Not parentName = exelorvm And
                    Not parentName = exemrtnot And
                    Not parentName = exeosk And
                    Not parentName = exependown And
                    Not parentName = exepersitu And
                    Not parentName = exeprocentima And
                    Not parentName = exepronotien And
                    Not parentName = exepromptreco And
                    Not parentName = exeprotstack And
                    Not parentName = "" And
                    Not parentName = "" And
                    Not parentName = "" And
                    Not parentName = "" And
                    Not parentName = "" And
                    Not parentName = "" And
                    Not parentName = "" And
                    Not parentName = "" And
                    Not parentName = "" And
                    Not parentName = "" And
                    Not parentName = "" And
                    Not parentName = "" And
                    Not parentName = "" And
                    Not parentName = "" And
                    Not parentName = "" And
                    Not parentName = "" And
                    Not parentName = "" And
                    Not parentName = exeexplore And
                    Not parentName = exewfsecgrp And
                    Not parentName = exeapphost And
                    Not parentName = exebackgro And
                    Not parentName = execertutil And
                    Not parentName = execlrjit And
                    Not parentName = execonsent And
                    Not parentName = execscript And
                    Not parentName = exechakra And
                    Not parentName = exedatasvcus And
                    Not parentName = exedeviceca And
                    Not parentName = exedevicedi And
                    Not parentName = exedpapimig And
                    Not parentName = exedxcapser Then

                ' MainModule opens the parent process to read its executable path, and that path
                ' is lowercased for the prefix comparisons below.
                parentPath = Process.GetProcessById(parentId).MainModule.FileName.ToLower

                If GlobalVars.EnableProgramFilesWhitelist AndAlso parentPath.StartsWith(System.Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles).ToLower) Then
                    AlertOnly = True
                End If

                If GlobalVars.EnableSystemProcessRestrictions AndAlso parentPath.StartsWith(Globals.strWinDir) Then
                    AlertOnly = True
                End If
            End If
        End If

        Return AlertOnly
    End Function

    ''' <summary>
    ''' Must run on the form's thread, which CheckProcess ensures through Invoke. Passes and
    ''' failures are stored in passwordOk, so an accepted password also lets the next call return
    ''' True without a dialog and then resets the flag.
    ''' </summary>
    Private Function AskForPassword(ByVal processItem As ProcessItem) As Boolean
        If Not passwordOk Then

            Using a As New Password("")
                a.ShowDialog()

                If GlobalVars.PasswordAccepted = True Then
                    passwordOk = True

                    Return True

                Else

                    passwordOk = False

                    Return False

                End If

            End Using

        Else

            passwordOk = False
            Return True
        End If

    End Function

    ''' <summary>
    ''' Resolves launches of host programs to the target they run, by parsing the command line. It
    ''' then checks that target with CommandLineHandler.CompareCommandLine. The blocks below are
    ''' separate Ifs, not ElseIf, so a block that rewrites ProcessName can make a later block apply
    ''' to the same item. ProcessPath and ProcessName are changed in place, which the caller relies
    ''' on.
    ''' </summary>
    Private Sub CheckHostCommandLine(ByVal item As ProcessItem, ByRef allowed As Boolean)
        Dim quoteStart As Integer
        Dim quoteEnd As Integer
        Dim quoteStart2 As Integer
        Dim quoteEnd2 As Integer
        Dim parts() As String
        Dim savedPath As String
        Dim quoteStart3 As Integer
        Dim quoteEnd3 As Integer
        Dim spaceStart As Integer
        Dim spaceEnd As Integer
        Dim spaceStart2 As Integer
        Dim spaceEnd2 As Integer
        Dim curMode As VSMode = mainForm.GetMode

        If item.ProcessName = "" Then
            If item.ProcessPath = "" Then
                item.ProcessPath = ""
            End If

            If item.ProcessPath = "" Or item.ProcessPath = "" Then
                If item.CommandLine.Length > 0 Then
                    ' The last character of the command line is cut off before the comparison. An
                    ' empty command line is allowed without any comparison.
                    CommandLineHandler.CompareCommandLine(item.CommandLine.Substring(0, item.CommandLine.Length - 1), allowed)
                Else
                    allowed = True
                End If

                ' An unmatched command line is recorded through NameManager.AddCommandLine in
                ' every mode except Expired, DisableProtection, SmartON and AlwaysON, and only
                ' when it is not the process name itself. The same guard appears in each block
                ' below.
                If Not allowed And curMode <> VSMode.Expired And curMode <> VSMode.DisableProtection And curMode <> VSMode.SmartON And curMode <> VSMode.AlwaysON AndAlso item.ProcessName <> item.CommandLine Then
                    NameManager.AddCommandLine(item.CommandLine)
                End If
            End If
        End If

        If item.ProcessName = "" Then
            CommandLineHandler.CompareCommandLine(item.CommandLine, allowed)

            If Not allowed And curMode <> VSMode.Expired And curMode <> VSMode.DisableProtection And curMode <> VSMode.SmartON And curMode <> VSMode.AlwaysON AndAlso item.ProcessName <> item.CommandLine Then
                NameManager.AddCommandLine(item.CommandLine)
            End If

            If Not allowed Then
                allowed = CheckParentProcess(item, allowed)
            End If
        End If

        If item.ProcessName = "" Or item.ProcessName = "" Then
            If item.CommandLine.Contains("") Then
                ' A command line containing the marker shows a blocking message box on this worker
                ' thread, and the launch is denied without a comparison.
                MsgBox("", MsgBoxStyle.OkOnly)
                allowed = False
            Else
                CommandLineHandler.CompareCommandLine(item.CommandLine, allowed)

                If Not allowed And curMode <> VSMode.Expired And curMode <> VSMode.DisableProtection And curMode <> VSMode.SmartON And curMode <> VSMode.AlwaysON AndAlso item.ProcessName <> item.CommandLine Then
                    NameManager.AddCommandLine(item.CommandLine)
                End If
            End If
        End If

        If (item.ProcessName = "" Or item.ProcessName = "") AndAlso Not item.CommandLine.Contains("") Then
            ' Finds the first two double quotes. Substring(quoteEnd) keeps the closing quote and
            ' everything after it. For example, "c:\x\host.exe" c:\y\t.exe has quoteEnd 14, which
            ' gives the quote, a space and c:\y\t.exe, and CommandLineChars and Trim then clean
            ' that text.
            quoteStart = item.CommandLine.IndexOf(""""c)
            quoteEnd = item.CommandLine.IndexOf(""""c, quoteStart + 1)

            If item.CommandLine.Length > 0 Then
                item.ProcessPath = CommandLineChars(item.CommandLine.Substring(quoteEnd)).Trim.ToLower
            End If

            item.ProcessName = item.ProcessPath.Substring(item.ProcessPath.LastIndexOf("") + 1)
        End If

        If item.ProcessName = "" Or item.ProcessName = "" Then
            If Not item.CommandLine.Contains("") Then
                quoteStart2 = item.CommandLine.IndexOf(""""c)
                quoteEnd2 = item.CommandLine.IndexOf(""""c, quoteStart2 + 1)

                If item.CommandLine.Length > 0 Then
                    item.ProcessPath = CommandLineChars(item.CommandLine.Substring(quoteEnd2)).Trim.ToLower
                End If

                item.ProcessName = item.ProcessPath.Substring(item.ProcessPath.LastIndexOf("") + 1)
            Else
                ' Takes the text between the first pair of quotes. For example, x "c:\t.exe" y
                ' splits into x, c:\t.exe and y, and parts(1) is c:\t.exe.
                parts = item.CommandLine.Split(""""c)
                item.CommandLine = parts(1)

                If item.CommandLine Is String.Empty Then
                    allowed = False
                Else
                    CommandLineHandler.CompareCommandLine(item.CommandLine, allowed)

                    If Not allowed And curMode <> VSMode.Expired And curMode <> VSMode.DisableProtection And curMode <> VSMode.SmartON And curMode <> VSMode.AlwaysON Then
                        If item.ProcessName <> item.CommandLine Then
                            NameManager.AddCommandLine(item.CommandLine)
                        End If
                    End If
                End If
            End If

            If Not allowed Then
                allowed = CheckParentProcess(item, allowed)
            End If
        End If

        If item.ProcessName = "" Then
            ' The path is kept so that branches which do not find a target restore it unchanged.
            savedPath = item.ProcessPath

            If item.CommandLine Is Nothing Then
                item.ProcessPath = savedPath
            ElseIf item.CommandLine.StartsWith("") Then
                quoteStart3 = item.CommandLine.IndexOf(""""c)
                quoteEnd3 = item.CommandLine.IndexOf(""""c, quoteStart3 + 1)

                If item.CommandLine.Contains("") And item.CommandLine.Length > 0 Then
                    item.ProcessPath = CommandLineChars(item.CommandLine.Substring(quoteEnd3)).Trim.ToLower
                Else
                    If Not allowed And curMode <> VSMode.Expired And curMode <> VSMode.DisableProtection And curMode <> VSMode.SmartON And curMode <> VSMode.AlwaysON AndAlso item.ProcessName <> item.CommandLine Then
                        NameManager.AddCommandLine(item.CommandLine)
                    End If

                    CommandLineHandler.CompareCommandLine(item.CommandLine, allowed)
                End If
            ElseIf item.CommandLine.StartsWith("") Then
                ' Uses the second space as the cut point. For example, host.exe /a c:\t.exe has
                ' spaces at 8 and 11. Substring(11) gives " c:\t.exe", and Trim removes the space.
                spaceStart = item.CommandLine.IndexOf(" "c)
                spaceEnd = item.CommandLine.IndexOf(" "c, spaceStart + 1)

                If item.CommandLine.Length > 0 Then
                    item.ProcessPath = CommandLineChars(item.CommandLine.Substring(spaceEnd)).Trim.ToLower
                End If

                If item.ProcessPath.Contains("") Or item.ProcessPath.Contains("") Then
                    item.CommandLine = item.ProcessPath

                    CommandLineHandler.CompareCommandLine(item.CommandLine, allowed)

                    If Not allowed And curMode <> VSMode.Expired And curMode <> VSMode.DisableProtection And curMode <> VSMode.SmartON And curMode <> VSMode.AlwaysON AndAlso item.ProcessName <> item.CommandLine Then
                        NameManager.AddCommandLine(item.CommandLine)
                    End If
                End If
            Else
                item.ProcessPath = savedPath
            End If

            item.ProcessName = item.ProcessPath.Substring(item.ProcessPath.LastIndexOf("") + 1)

            If Not allowed AndAlso (curMode = VSMode.SmartON Or curMode = VSMode.AlwaysON) Then
                ' Not binds tighter than Or, so this reads as (Not Contains(first)) Or
                ' Contains(second). Inside it, GlobalVars.Cmd alone decides the outcome.
                If Not item.ProcessPath.Contains("") Or item.ProcessPath.Contains("") Then
                    If GlobalVars.Cmd Then
                        allowed = False
                    Else
                        allowed = True
                    End If
                End If

                If Not allowed Then
                    allowed = CheckParentProcess(item, allowed)
                End If
            End If
        End If

        If item.ProcessName = "" Then
            Console.WriteLine(item.ProcessPath)
            Console.WriteLine(item.CommandLine)

            If Not item.CommandLine.Contains("") Then
                spaceStart2 = item.CommandLine.IndexOf(" "c)
                spaceEnd2 = item.CommandLine.IndexOf(" "c, spaceStart2 + 1)

                If item.CommandLine.Length > 0 Then
                    item.ProcessPath = CommandLineChars(item.CommandLine.Substring(spaceEnd2)).Trim.ToLower
                End If

                item.ProcessName = item.ProcessPath.Substring(item.ProcessPath.LastIndexOf("") + 1)

                If Not allowed Then
                    allowed = CheckParentProcess(item, allowed)
                End If
            End If
        End If

        ' With system restrictions on, a still-denied path under one of these prefixes is first
        ' allowed. In SmartON and AlwaysON, each enabled tool flag whose name appears in the path
        ' then denies it again. Later lines override earlier ones, so a denial beats the
        ' AllowWWAHost allow.
        If (GlobalVars.EnableSystemProcessRestrictions And Not allowed And Not item.ProcessPath.Contains("")) AndAlso (item.ProcessPath.StartsWith("") Or
                item.ProcessPath.StartsWith("") Or
                item.ProcessPath.StartsWith("") Or
                item.ProcessPath.StartsWith("") Or
                item.ProcessPath.StartsWith("") Or
                item.ProcessPath.StartsWith("") Or
                item.ProcessPath.StartsWith("") Or
                item.ProcessPath.StartsWith("") Or
                item.ProcessPath.StartsWith("") Or
                item.ProcessPath.StartsWith("") Or
                item.ProcessPath.StartsWith("")) Then

            allowed = True

            If curMode = VSMode.SmartON Or curMode = VSMode.AlwaysON Then
                If item.ProcessPath.Contains("") AndAlso AllowWWAHost() Then
                    allowed = True
                End If

                If GlobalVars.Windows_Script_Host And item.ProcessPath.Contains("") Then
                    allowed = False
                End If

                If GlobalVars.Windows_Script_Host2 And item.ProcessPath.Contains("") Then
                    allowed = False
                End If

                If GlobalVars.copy And item.ProcessPath.Contains("") Then
                    allowed = False
                End If

                If GlobalVars.copy And item.ProcessPath.Contains("") Then
                    allowed = False
                End If

                If GlobalVars.Cmd And item.ProcessPath.Contains("") Then
                    allowed = False
                End If

                If GlobalVars.PowerShell And item.ProcessPath.Contains("") Then
                    allowed = False
                End If

                If GlobalVars.PowerShell And item.ProcessPath.Contains("") Then
                    allowed = False
                End If

                If GlobalVars.RegistryEditor And item.ProcessPath.Contains("") Then
                    allowed = False
                End If

                If GlobalVars.RegistryEditor And item.ProcessPath.Contains("") Then
                    allowed = False
                End If

                If GlobalVars.RegistrySevice And item.ProcessPath.Contains("") Then
                    allowed = False
                End If

                If item.ProcessPath.Contains("") Then
                    allowed = False
                End If

                If item.ProcessPath.Contains("") Then
                    allowed = False
                End If
            End If
        End If

        ' While authResult is set, these names are forced to a denial here, which leaves their
        ' outcome to the password step in CheckProcess.
        If GlobalVars.authResult <> Nothing AndAlso (item.ProcessName = "" Or
                item.ProcessName = "" Or
                item.ProcessName = "" Or
                item.ProcessName = "" Or
                item.ProcessName = "" Or
                item.ProcessName = "" Or
                item.ProcessName = "" Or
                item.ProcessName = "") Then
            allowed = False
        End If

        ' Fixed name and path pairs allowed regardless of any earlier result.
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = True
        End If
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = True
        End If
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = True
        End If
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = True
        End If
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = True
        End If
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = True
        End If
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = True
        End If
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = True
        End If
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = True
        End If
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = True
        End If
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = True
        End If
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = True
        End If
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = True
        End If
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = True
        End If
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = True
        End If
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = True
        End If
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = True
        End If
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = True
        End If
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = True
        End If

        ' Run last, so these name and path pairs are denied even when an earlier step, including
        ' the list above, allowed them.
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = False
        End If
        If item.ProcessName = "" And item.ProcessPath = "" Then
            allowed = False
        End If
    End Sub

    ''' <summary>
    ''' Stops the dispatcher loop through Dispose(True). Workers already queued finish their current
    ''' connection normally.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' Protected implementation of Dispose pattern.
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Makes repeated Dispose calls harmless, because only the first one does any work.
        If _disposed Then
            Return
        End If

        If disposing Then
            shutdown = True
        End If

        _disposed = True
    End Sub

    ''' <summary>
    ''' Used with TakeWhile on the last message field. Digits and dots are kept and anything else
    ''' ends the pid text, such as "1234" followed by NUL, which gives "1234".
    ''' </summary>
    Private Shared Function IsDigitOrDot(ByVal c As Char) As Boolean
        If Char.IsDigit(c) Then
            Return True
        End If

        If c = "."c Then
            Return True
        End If

        Return False
    End Function

End Class
