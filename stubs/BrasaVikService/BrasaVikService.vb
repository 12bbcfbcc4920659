' STAND-IN for the Windows service behind the WCF contract IBrasaVik (the program's BrasaVikClient talks to it).
' It hosts IBrasaVik (the program's Classes.vb, from the program's assembly) over BasicHttpBinding at
' http://127.0.0.1:8733/BrasaVikService and does each operation's work on this machine:
'   GetSHA256                  SHA-256 of the file as lowercase hex ("" when the file does not exist)
'   GetParentProcess           the parent pid from /proc/<pid>/stat (-1 when there is none)
'   GetExploitParentProcess    the same parent pid (the program checks its name against exploitable hosts)
'   QuarantineFile             moves the file to the given destination
'   IsCPNInstalled/InstallCPN  a flag "cpn" in the state file (not installed until InstallCPN)
'   AutoStartWithWindows       a flag "autostart" in the state file
'   TakeSnapshot               puts each program file in /usr/bin (this machine's program folder, symbolic links left
'                              out) into the program's snapshot storage (the file "lc" in the program's folder, through
'                              the program's own SnapShotStorage): its path, its name as the program's new-process
'                              handlers take it from a path, and its SHA-256 as GetSHA256 gives it; programs already
'                              there are left as they are
' Start: mono BrasaVikService.exe [programFolder [stateFolder [address]]]; it runs until killed. The program's folder
' is where BrasaVik.exe keeps its storage; the state file "state" is kept in the state folder (both default: beside
' this exe).
Imports System.IO
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports BrasaVik

Module Program
    Public ProgramFolder, StateFolder As String

    Sub Main(args As String())
        ProgramFolder = If(args.Length > 0, args(0), AppDomain.CurrentDomain.BaseDirectory)
        StateFolder = If(args.Length > 1, args(1), AppDomain.CurrentDomain.BaseDirectory)
        ' The HTTP listener and the calls share the thread pool: threads ready for calls that come together
        Threading.ThreadPool.SetMinThreads(32, 32)
        Dim address = If(args.Length > 2, args(2), "http://127.0.0.1:8733/BrasaVikService")
        Using host As New ServiceHost(GetType(Service), New Uri(address))
            host.AddServiceEndpoint(GetType(IBrasaVik), New BasicHttpBinding(), "")
            host.Open()
            Console.WriteLine("BrasaVikService stand-in listening on " & host.BaseAddresses(0).ToString())
            Threading.Thread.Sleep(Threading.Timeout.Infinite)
        End Using
    End Sub
End Module

' Calls are served side by side, as the program's threads make them
<ServiceBehavior(ConcurrencyMode:=ConcurrencyMode.Multiple, InstanceContextMode:=InstanceContextMode.PerCall)>
Public Class Service
    Implements IBrasaVik

    Private Shared ReadOnly StateLock As New Object

    Private Shared Function Flag(name As String, defaultValue As Boolean) As Boolean
        Dim stateFile = Path.Combine(StateFolder, "state")
        SyncLock StateLock
            If File.Exists(stateFile) Then
                For Each line In File.ReadAllLines(stateFile)
                    If line.StartsWith(name & "=") Then Return Boolean.Parse(line.Substring(name.Length + 1))
                Next
            End If
        End SyncLock
        Return defaultValue
    End Function

    Private Shared Sub SetFlag(name As String, value As Boolean)
        Dim stateFile = Path.Combine(StateFolder, "state")
        SyncLock StateLock
            Dim lines As New List(Of String)
            If File.Exists(stateFile) Then lines.AddRange(File.ReadAllLines(stateFile).Where(Function(l) Not l.StartsWith(name & "=")))
            lines.Add(name & "=" & value.ToString())
            File.WriteAllLines(stateFile, lines)
        End SyncLock
    End Sub

    Public Sub TakeSnapshot() Implements IBrasaVik.TakeSnapshot
        Dim programs = Directory.GetFiles("/usr/bin").Where(Function(f) Not File.GetAttributes(f).HasFlag(FileAttributes.ReparsePoint))
        Dim snapshotFile = Path.Combine(ProgramFolder, "lc")
        If Not File.Exists(snapshotFile) Then Storage.InitializeSnapShotFileSchema(snapshotFile)
        Dim snapshot As New SnapShotStorage(snapshotFile)
        For Each program In programs
            Dim item As New ProcessItem(0, program.Substring(program.LastIndexOf("\"c) + 1), program, GetSHA256(program), Nothing)
            If Not snapshot.DoesProcessExists(item) Then snapshot.AddProcess(item)
        Next
    End Sub

    Public Function IsCPNInstalled() As Boolean Implements IBrasaVik.IsCPNInstalled
        Return Flag("cpn", False)
    End Function

    Public Function InstallCPN() As Boolean Implements IBrasaVik.InstallCPN
        SetFlag("cpn", True)
        Return True
    End Function

    Public Function AutoStartWithWindows(mode As Boolean) As Boolean Implements IBrasaVik.AutoStartWithWindows
        SetFlag("autostart", mode)
        Return True
    End Function

    Public Function GetSHA256(fileName As String) As String Implements IBrasaVik.GetSHA256
        If Not File.Exists(fileName) Then Return String.Empty
        Using sha = SHA256.Create()
            Return String.Concat(sha.ComputeHash(File.ReadAllBytes(fileName)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    Public Function GetParentProcess(processId As Integer) As Integer Implements IBrasaVik.GetParentProcess
        Try
            Dim stat = File.ReadAllText("/proc/" & processId & "/stat")
            ' after "pid (comm) ": state, ppid, ...
            Dim parentId = Integer.Parse(stat.Substring(stat.LastIndexOf(")"c) + 2).Split(" "c)(1))
            Return If(parentId = 0, -1, parentId)
        Catch ex As IOException
            Return -1
        End Try
    End Function

    Public Function GetExploitParentProcess(processId As Integer) As Integer Implements IBrasaVik.GetExploitParentProcess
        Return GetParentProcess(processId)
    End Function

    Public Sub QuarantineFile(Source As String, Destination As String) Implements IBrasaVik.QuarantineFile
        File.Move(Source, Destination)
    End Sub
End Class
