' Re-checks programs already tracked in RTSWatchdog.CoreActiveProcessList, and files found under
' the temporary and application-data folders, then writes a new scan result for each back into
' that list. The new result comes from a remote database record or a VoodooAi composite score.
' ScanWhitelist walks the list and copies some files to a backup under the data folder first. It
' fills in any missing hash, signature and size, asks AzureDatabaseFetchModule for a
' pipe-separated record, and falls back to VoodooAi when none comes back.
' ScanVulnerableDirectories fills SubdirsList through the recursive CheckDirectory, adds matching
' files to the list when absent and reclassifies those whose stored result matches a chosen value.
' Both public scans use the class fields as per-item scratch state, so one instance must not run
' them at the same time.
Option Compare Text

Imports System.IO
Imports System.Security
Imports System.Security.Permissions

''' <summary>
''' The fields below hold the values of the item currently being scanned. The scan methods and
''' AzureDatabaseFetchModule read them directly instead of taking parameters, so they must be
''' assigned before each ProcessItem is built or each query is sent.
''' </summary>
Public Class RealtimeScanner

    Implements IDisposable

#Region "RealtimeScanner"

    Public Sub New()
        ' My.Forms creates the default Main instance if none exists yet. Its BrasaVikService does
        ' the first backup copy attempt in ScanWhitelist.
        SOURCEBOXGuiPointer = My.Forms.Main
    End Sub

#End Region

#Region "Variables"

    ''' <summary>
    ''' Main form
    ''' </summary>
    Private SOURCEBOXGuiPointer As Main


    'Process item
    Private ScannedProcessItem As ProcessItem


    'Late entry to process paths
    Private LateEntryIgnoredPaths As New List(Of String)


    'Locals
    Private ProcessName As String = Nothing
    ''' <summary>
    ''' ProcessPath starts as the list entry's path and is replaced by BackupPath when a backup is
    ''' made, so hashing, signature reading and the list update then use the copy's path.
    ''' </summary>
    Private ProcessPath As String = Nothing
    Private BackupPath As String = Nothing
    Private ProcessHash As String = Nothing
    Private ProcessPublisher As String = Nothing
    Private ExactName As Boolean = False
    Private CloseProcess As Boolean = False
    ''' <summary>
    ''' ULong so it can take FileLen's result and the fetched record's size;
    ''' AzureDatabaseFetchModule narrows it to Int64 for SQL.
    ''' </summary>
    Private ProcessFileSize As ULong = 0
    ''' <summary>
    ''' Starts as the list entry's ScanResult and is overwritten with the level derived from
    ''' FCResult before the list is updated.
    ''' </summary>
    Private ProcessDetectionCount As Integer = 0

    'Locals

    Private IsCriticalFile As Boolean
    Private LowScoreRecurrence As Boolean = False
    Private CleanRecurrence As Boolean = True

    Private Relat_NumOfProcesses As Integer = 0


    ''' <summary>
    ''' Initial values come from the string table through CInt or CDbl, so a decoded value that
    ''' isn't numeric makes construction throw InvalidCastException. These counters are sent as
    ''' query parameters and may be overwritten by the fetched record.
    ''' </summary>
    Private RealtimeCounter As Integer = CInt(StringTable.Decode("", 8))
    Private NumOfThreats As Integer = CInt(StringTable.Decode("", 2))
    Private Lc_Quar_Proc_Num As Integer = CInt(StringTable.Decode("", 4))
    Private Lc_Quar_OK_Proc_Num As Integer = CInt(StringTable.Decode("", 1))
    Private NumOfPassiveClean As Integer = CInt(StringTable.Decode("", 3))

    ''' <summary>
    ''' Like the effective values below, these two only travel to the database as parameters and
    ''' back from the fetched record in this file.
    ''' </summary>
    Private IsFileLocked As Boolean = False
    Private IsReadOnlyEnabled As Boolean = False

    'effective locals
    Private EffectiveTrustRequirement As Double = CDbl(StringTable.Decode("", 2))
    Private EffectiveReputation As Double = CDbl(StringTable.Decode("", 8))
    Private EffectiveAILevel As Double = CDbl(StringTable.Decode("", 1))
    Private EffectiveTrustFactor As Double = CDbl(StringTable.Decode("", 0))
    ''' <summary>
    ''' Composite score. ScanWhitelist skips the update when it equals a decoded sentinel value;
    ''' otherwise it maps the score through the 0.95, 0.85 and 0.6 thresholds.
    ''' </summary>
    Private FCResult As Double = CDbl(StringTable.Decode("", 1))

    Private FileRelationship As Boolean = False

    'Files found in the scanned directories
    Private SubdirsList As New List(Of String)
    ''' <summary>
    ''' Byte threshold compared with ProcessItem.FileSize: 104857600 = 100 × 1024 × 1024, i.e. 100
    ''' MiB, so only larger files take the VoodooAi path in ScanVulnerableDirectories.
    ''' </summary>
    Private ProcessMaximumReturnSize As Integer = 104857600
    ''' <summary>
    ''' Set once by Dispose(Boolean), so repeated Dispose calls do nothing further.
    ''' </summary>
    Private DisposedValue As Boolean = False

#End Region

#Region "Late Entry"

    ''' <summary>
    ''' Code access security demands unrestricted environment permission from every caller before
    ''' the body runs.
    ''' </summary>
    <EnvironmentPermission(SecurityAction.Demand, Unrestricted:=True)>
    Public Sub ScanWhitelist()

        'Internet connection
        If Not Utilities.CheckForInternetConnection() Then Exit Sub

        'Parse
        For Each procItem As ProcessItem In RTSWatchdog.CoreActiveProcessList.GetAllProcess()

            ' Each process gets its own Try, so a failing entry is logged and the loop continues
            ' with the next one.
            Try

                'Check for null values
                If procItem.ProcessPath = Nothing Then Continue For

                'Check read permission
                If CheckProcessSystem(procItem.ProcessPath) Then

                    'Check for file suffix
                    If procItem.ProcessPath.ToLower.EndsWith(StringTable.Decode("", 8)) Then

                        'Initialize
                        Dim Relation As Boolean = False

                        'Initialize variables
                        ProcessName = procItem.ProcessName
                        ' These values are copied from the list entry so they can be filled in or
                        ' replaced before the entry is written back.
                        ProcessPath = procItem.ProcessPath
                        ProcessHash = procItem.ProcessHash
                        ProcessPublisher = procItem.ProcessPublisher
                        ProcessFileSize = procItem.FileSize
                        ProcessDetectionCount = procItem.ScanResult

                        'File Relationship for App Shield
                        Try
                            ' A path with this prefix is sent into the Catch branch by the
                            ' deliberate throw, which scans a backup copy instead of the original
                            ' file.
                            If ProcessPath.StartsWith(StringTable.Decode("", 8)) Then
                                Throw New Exception(StringTable.Decode("", 2))
                            End If

                            ' Regular path: the file is used in place, and Relation decides
                            ' whether it gets hashed and scored at all.
                            Relation = File.Exists(ProcessPath)
                        Catch ex As Exception

                            'Create backup directory
                            If Not Directory.Exists(AppPaths.GetDataFolder() + StringTable.Decode("", 6)) Then
                                ' Makes sure a folder exists under the data folder before the
                                ' backup is written there.
                                Directory.CreateDirectory(AppPaths.GetDataFolder() + StringTable.Decode("", 4))
                            End If

                            'Set path
                            BackupPath = AppPaths.GetDataFolder() + StringTable.Decode("", 6) + ProcessName

                            'Delete if exists
                            If File.Exists(BackupPath) Then
                                ' File.Copy without overwrite throws IOException when the target
                                ' exists, so a stale backup is removed first.
                                File.Delete(BackupPath)
                            End If

                            'Use Common File Copy
                            SOURCEBOXGuiPointer.BrasaVikService.CopyFile(ProcessPath, BackupPath)

                            ' The service copy is tried first; File.Copy is used only when it left
                            ' no file behind.
                            If Not File.Exists(BackupPath) Then
                                File.Copy(ProcessPath, BackupPath) 'vulnerable backup
                            End If

                            ' From here on, hashing, signature and size use the backup copy.
                            ProcessPath = BackupPath

                            'check for read-only
                            Dim IsReadOnly As Boolean = False

                            Dim DetectorProtection As New FileInfo(ProcessPath)

                            ' A read-only attribute carried over from the source would make
                            ' File.Delete fail with UnauthorizedAccessException during cleanup, so
                            ' it is cleared on the copy.
                            If DetectorProtection.IsReadOnly Then
                                DetectorProtection.IsReadOnly = False
                                IsReadOnly = True
                            End If

                            ' Relation is true only if the backup really exists after both copy
                            ' attempts.
                            Relation = File.Exists(ProcessPath)

                        End Try

                        'File Exists
                        If Relation Then

                            'Get Hash if null
                            If ProcessHash = Nothing Then
                                ' Hash, signature and size are computed only when the list entry
                                ' lacks them, which avoids rereading the file for entries already
                                ' filled in.
                                ProcessHash = Crypto.GetSHA256(ProcessPath)
                            End If

                            'Get Digital Signature
                            If ProcessPublisher = Nothing Then
                                ProcessPublisher = Utilities.GetDigitalSignature(ProcessPath)
                            End If

                            'Get File Size
                            If ProcessFileSize = 0 Then
                                ' FileLen returns a Long; CULng turns it into the ULong that
                                ' ProcessItem and the database query expect.
                                ProcessFileSize = CULng(FileLen(ProcessPath))
                            End If

                            'Add a new process
                            ScannedProcessItem = New ProcessItem(DateTime.Now, RTSWatchdog.CurrentUserName, Nothing, 0, 0, ProcessName, ProcessPath, ProcessHash, ProcessPublisher, Nothing, ProcessFileSize, 0, Nothing, Nothing, 0, 0, ProcessDetectionCount, DateTime.Now, RealtimeCounter, NumOfThreats, Lc_Quar_Proc_Num, FCResult)

                            'Only entries with a clean scan are checked again
                            If ProcessDetectionCount = CDbl(StringTable.Decode("", 0)) Then

                                'Fetch Composite
                                Dim FetchResult As String = AzureDatabaseFetchModule(ProcessHash, ProcessFileSize)

                                ' An empty string means the database was unreachable, had no
                                ' matching row or failed, and leads to the VoodooAi fallback.
                                If FetchResult <> String.Empty Then

                                    ' Fields are positional: "True|2048|3" sets CloseProcess to
                                    ' True, ProcessFileSize to 2048 and RealtimeCounter to 3.
                                    ' Every later field keeps its current value. A piece that
                                    ' CType cannot convert throws, and the per-item Catch logs it.
                                    Dim LateEntryProcList As String() = FetchResult.Split("|"c)

                                    'Process data
                                    If LateEntryProcList.Length > 0 Then CloseProcess = CType(LateEntryProcList(0), Boolean)
                                    If LateEntryProcList.Length > 1 Then ProcessFileSize = CType(LateEntryProcList(1), ULong)
                                    If LateEntryProcList.Length > 2 Then RealtimeCounter = CType(LateEntryProcList(2), Integer)
                                    If LateEntryProcList.Length > 3 Then NumOfThreats = CType(LateEntryProcList(3), Integer)
                                    If LateEntryProcList.Length > 4 Then Lc_Quar_Proc_Num = CType(LateEntryProcList(4), Integer)
                                    If LateEntryProcList.Length > 5 Then NumOfPassiveClean = CType(LateEntryProcList(5), Integer)
                                    If LateEntryProcList.Length > 6 Then IsFileLocked = CType(LateEntryProcList(6), Boolean)
                                    If LateEntryProcList.Length > 7 Then IsReadOnlyEnabled = CType(LateEntryProcList(7), Boolean)
                                    If LateEntryProcList.Length > 8 Then EffectiveTrustRequirement = CType(LateEntryProcList(8), Double)
                                    If LateEntryProcList.Length > 9 Then EffectiveReputation = CType(LateEntryProcList(9), Double)
                                    If LateEntryProcList.Length > 10 Then EffectiveAILevel = CType(LateEntryProcList(10), Double)
                                    If LateEntryProcList.Length > 11 Then EffectiveTrustFactor = CType(LateEntryProcList(11), Double)
                                    ' FCResult, whether fetched here or scored by VoodooAi, feeds
                                    ' a ladder of strict > tests. For example, 0.97 takes the
                                    ' first branch, 0.95 exactly and 0.9 take the second, and 0.6
                                    ' exactly falls through to the final Else.
                                    If LateEntryProcList.Length > 12 Then FCResult = CType(LateEntryProcList(12), Double)

                                Else

                                    'Do VoodooAI
                                    If FileRelationship = False Then
                                        ' Only the fallback path builds a VoodooAi, from
                                        ' ScannedProcessItem and the current EffectiveReputation.
                                        ' The Using block disposes it once the composite has been
                                        ' read.
                                        Using DoVoodooAi As New VoodooAi(ScannedProcessItem, True, False, CInt(StringTable.Decode("", 1)), EffectiveReputation)
                                            ' ReturnVoodooAiComposite's result is converted with
                                            ' CDbl so it can be compared against the same
                                            ' thresholds as a fetched FCResult.
                                            FCResult = CDbl(DoVoodooAi.ReturnVoodooAiComposite())
                                        End Using
                                    End If

                                End If

                                'Trap False Positive
                                If FCResult <> CDbl(StringTable.Decode("", 2)) Then

                                    'Update Threat Level
                                    If FCResult > 0.95 Then
                                        'Double confirmed threat
                                        ProcessDetectionCount = CInt(StringTable.Decode("", 7))
                                    ElseIf FCResult > 0.85 Then
                                        'Possible threat though need to be checked
                                        ProcessDetectionCount = CInt(StringTable.Decode("", 4))
                                    ElseIf FCResult > 0.6 Then
                                        'Apparently suspicious
                                        ProcessDetectionCount = CInt(StringTable.Decode("", 3))
                                    Else
                                        'Clean
                                        ProcessDetectionCount = CInt(StringTable.Decode("", 3))
                                    End If

                                    'Update App Shield List
                                    RTSWatchdog.CoreActiveProcessList.UpdateScanResult(New ProcessItem(DateTime.Now, RTSWatchdog.CurrentUserName, Nothing, 0, 0, ProcessName, ProcessPath, ProcessHash, ProcessPublisher, Nothing, ProcessFileSize, 0, Nothing, Nothing, 0, 0, ProcessDetectionCount, DateTime.Now, RealtimeCounter, NumOfThreats, Lc_Quar_Proc_Num, FCResult))
                                End If

                            End If

                        End If

                        'File exists and Delete if necessary
                        If File.Exists(BackupPath) AndAlso BackupPath IsNot Nothing Then File.Delete(BackupPath)

                        'Clean Up
                        ProcessName = Nothing
                        ' Every field goes back to its default so the next process doesn't inherit
                        ' this item's hash, size, counters or score. This reset runs only for
                        ' paths that passed the permission and suffix checks.
                        ProcessPath = Nothing
                        BackupPath = Nothing
                        ProcessHash = Nothing
                        ProcessPublisher = Nothing
                        ExactName = False
                        CloseProcess = False
                        ProcessFileSize = 0
                        ProcessDetectionCount = 0
                        RealtimeCounter = CInt(StringTable.Decode("", 5))
                        NumOfThreats = CInt(StringTable.Decode("", 4))
                        Lc_Quar_Proc_Num = CInt(StringTable.Decode("", 0))
                        Lc_Quar_OK_Proc_Num = CInt(StringTable.Decode("", 1))
                        NumOfPassiveClean = CInt(StringTable.Decode("", 3))
                        IsFileLocked = False
                        IsReadOnlyEnabled = False
                        EffectiveTrustRequirement = CDbl(StringTable.Decode("", 6))
                        EffectiveReputation = CDbl(StringTable.Decode("", 5))
                        EffectiveAILevel = CDbl(StringTable.Decode("", 0))
                        EffectiveTrustFactor = CDbl(StringTable.Decode("", 4))
                        FCResult = CDbl(StringTable.Decode("", 1))
                        FileRelationship = False

                    End If
                End If

            Catch ex As Exception
                ' The failing path is logged along with the exception message and stack trace.
                Dim ErrorParts As String() = {StringTable.Decode("", 6), ex.Message, StringTable.Decode("", 0), ex.StackTrace, StringTable.Decode("", 6), procItem.ProcessPath}
                DeveloperLog.LogError(String.Concat(ErrorParts))
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Checks code access security policy, not file system ACLs: a read permission for the path
    ''' must be a subset of the AppDomain's grant set. In a fully trusted AppDomain the grant set is
    ''' unrestricted, so this returns True.
    ''' </summary>
    Private Function CheckProcessSystem(ByVal fs As String) As Boolean

        ' FileIOPermission throws ArgumentException for a malformed path. Only
        ' UnauthorizedAccessException is caught here, so other errors reach ScanWhitelist's
        ' per-item Catch.
        Try

            'Create an empty permission set
            Dim oSecurity = New PermissionSet(PermissionState.None)

            'Check for authorization
            Dim oAccessSystemRestrictedFolder As New FileIOPermission(FileIOPermissionAccess.Read, fs)
            ' The set holds only this one read permission, so the subset test asks about this path
            ' alone.
            oSecurity.AddPermission(oAccessSystemRestrictedFolder)

            'Return check result
            If oSecurity.IsSubsetOf(AppDomain.CurrentDomain.PermissionSet) Then
                Return True
            Else
                Return False
            End If

        Catch ex As UnauthorizedAccessException
            ' The refused path is logged and False makes ScanWhitelist skip the entry.
            DeveloperLog.LogError(StringTable.Decode("", 8) & fs)
            Return False
        End Try

    End Function

#End Region

#Region "Vulnerable Files"

    ''' <summary>
    ''' Depth-first walk that appends every file matching the decoded pattern to SubdirsList. Files
    ''' of a directory are added before its subdirectories are visited.
    ''' </summary>
    Private Sub CheckDirectory(ByVal dirPath As String)

        ' An error in one directory is caught inside that call. The directory's remaining work
        ' stops, but its siblings and parents continue, and files already added stay in the list.
        Try
            'Retrieve files
            Dim files As String() = Directory.GetFiles(dirPath, StringTable.Decode("", 6))

            'Collect the files
            For i As Integer = 0 To files.Length - 1

                'Check file
                SubdirsList.Add(files(i))

            Next

            'Perform recursion
            Dim subdirs As String() = Directory.GetDirectories(dirPath)

            'Request scan
            For i As Integer = 0 To subdirs.Length - 1

                'Scan dir
                CheckDirectory(subdirs(i))

            Next
        Catch ex As Exception
            'Trap
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Callers need the same unrestricted environment permission as ScanWhitelist.
    ''' </summary>
    <EnvironmentPermission(SecurityAction.Demand, Unrestricted:=True)>
    Public Sub ScanVulnerableDirectories()

        'Check for internet connection
        If Not Utilities.CheckForInternetConnection() Then Exit Sub

        'Initialize locals
        Dim Subdirectories As New List(Of String)

        'Add appdata directories
        Subdirectories.Add(RTSWatchdog.SystemTempFolder)   'User Temp directory
        ' The three roots are walked one after another, so SubdirsList ends up holding temp files,
        ' then common application data, then the user's application data.
        Subdirectories.Add(RTSWatchdog.SystemCommonAppData) 'Common Application Data directory
        Subdirectories.Add(RTSWatchdog.SystemUserAppDataFolder)   'Current User Application Data directory

        'Set scan request
        For Each subd As String In Subdirectories

            'Scan dir
            CheckDirectory(subd)

        Next

        'Add to App Shield List and update scan results
        For Each processP As String In SubdirsList

            ' Per-file Try: a locked, vanished or unreadable file is logged and the loop moves on.
            Try

                'Check for file extensions
                If processP.ToLower.EndsWith(StringTable.Decode("", 2)) Or processP.ToLower.EndsWith(StringTable.Decode("", 5)) Or processP.ToLower.EndsWith(StringTable.Decode("", 1)) Then

                    'Initialize
                    ProcessPath = processP.ToLower

                    'Set process info
                    ProcessName = ProcessPath.Substring(ProcessPath.LastIndexOf(StringTable.Decode("", 2)) + 1).ToLower
                    ' The path was lowered before hashing, so list entries store lowercase paths
                    ' and names. If the decoded separator is absent, LastIndexOf returns -1, the
                    ' Substring starts at 0 and the whole path becomes the name.
                    ProcessHash = Crypto.GetSHA256(ProcessPath)
                    ProcessPublisher = Utilities.GetDigitalSignature(ProcessPath)
                    ProcessFileSize = CULng(FileLen(ProcessPath))

                    'Add a new temporary vulnerable directory whitelist object
                    ScannedProcessItem = New ProcessItem(DateTime.Now, RTSWatchdog.CurrentUserName, Nothing, 0, 0, ProcessName, ProcessPath, ProcessHash, ProcessPublisher, Nothing, ProcessFileSize, 0, Nothing, Nothing, 0, 0, CInt(StringTable.Decode("", 5)), DateTime.Now, RealtimeCounter, NumOfThreats, Lc_Quar_Proc_Num, FCResult)

                    'Check for listing consistency
                    Dim vulnpCheck As New ProcessItem(DateTime.Now, RTSWatchdog.CurrentUserName, Nothing, 0, 0, ProcessName, ProcessPath, ProcessHash, ProcessPublisher, Nothing, ProcessFileSize, 0, Nothing, Nothing, 0, 0, CInt(StringTable.Decode("", 2)), DateTime.Now, RealtimeCounter, NumOfThreats, Lc_Quar_Proc_Num, FCResult)

                    'Critically avoid adding duplicate entries
                    If Not RTSWatchdog.CoreActiveProcessList.DoesProcessExists(vulnpCheck) Then
                        ' Adding only when DoesProcessExists is false stops repeated runs from
                        ' inserting the same file twice; the lookup below then reads whichever
                        ' entry the list holds.
                        RTSWatchdog.CoreActiveProcessList.AddProcess(vulnpCheck)
                    End If

                    'Get whitelist scan result
                    Dim vulnpfetch As Integer = Convert.ToInt32(RTSWatchdog.CoreActiveProcessList.GetScanResult(New ProcessItem(DateTime.Now, RTSWatchdog.CurrentUserName, Nothing, 0, 0, ProcessName, ProcessPath, ProcessHash, ProcessPublisher, Nothing, ProcessFileSize, 0, Nothing, Nothing, 0, 0, CInt(StringTable.Decode("", 3)), DateTime.Now, RealtimeCounter, NumOfThreats, Lc_Quar_Proc_Num, FCResult)))

                    'Vulnerable directory approach
                    If vulnpfetch = CDbl(StringTable.Decode("", 7)) Then

                        ' Re-checks the file, since it may have been removed between collection
                        ' and this point.
                        If File.Exists(ScannedProcessItem.ProcessPath) Then

                            'Reset variables
                            RealtimeCounter = 0
                            ' Counters and the ignored-path list are reset per file so one file's
                            ' history doesn't carry over to the next.
                            NumOfThreats = 0
                            NumOfPassiveClean = CInt(StringTable.Decode("", 7))
                            LateEntryIgnoredPaths.Clear()
                            LowScoreRecurrence = False

                            'Perform scan
                            If ScannedProcessItem.FileSize > ProcessMaximumReturnSize Then

                                'AI
                                Using DoVoodooAi As New VoodooAi(ScannedProcessItem, True, False, CInt(StringTable.Decode("", 2)), EffectiveReputation)
                                    ' Files over the 100 MiB ProcessMaximumReturnSize are scored
                                    ' by VoodooAi.
                                    FCResult = CDbl(DoVoodooAi.ReturnVoodooAiComposite())
                                End Using

                                ' Same strict > ladder as ScanWhitelist: a composite of 0.9 takes
                                ' the second branch, and 0.6 exactly falls through to the final
                                ' Else.
                                If FCResult > 0.95 Then
                                    'Double confirmed threat
                                    vulnpfetch = CInt(StringTable.Decode("", 4))
                                ElseIf FCResult > 0.85 Then
                                    'Possible threat though need to be checked
                                    vulnpfetch = CInt(StringTable.Decode("", 1))
                                ElseIf FCResult > 0.6 Then
                                    'Apparently suspicious
                                    vulnpfetch = CInt(StringTable.Decode("", 0))
                                Else
                                    'Clean
                                    vulnpfetch = CInt(StringTable.Decode("", 8))
                                End If

                                'Update App Shield List
                                RTSWatchdog.CoreActiveProcessList.UpdateScanResult(New ProcessItem(DateTime.Now, RTSWatchdog.CurrentUserName, Nothing, 0, 0, ProcessName, ProcessPath, ProcessHash, ProcessPublisher, Nothing, ProcessFileSize, 0, Nothing, Nothing, 0, 0, vulnpfetch, DateTime.Now, RealtimeCounter, NumOfThreats, Lc_Quar_Proc_Num, FCResult))

                            Else

                                'Critical file whitelist at pulse entry

                                'Check the vulnerable critical file for incremental layers of trust and low score recurrence for aggressive test
                                If IsCriticalFile And NumOfThreats > 0 Then

                                    If RealtimeCounter = 0 And FCResult < 0.6 Then
                                        'First occurrence at cleanliness threshold, then leave it passive
                                        vulnpfetch = CInt(StringTable.Decode("", 3))
                                    ElseIf LowScoreRecurrence And FCResult < 0.4 Then
                                        'Recurrence spotted to low score, focus on scan
                                        vulnpfetch = CInt(StringTable.Decode("", 8))
                                    ElseIf RealtimeCounter < 4 And FCResult < 0.1 Then
                                        'Treat immediately but passive if trusted enough
                                        vulnpfetch = CInt(StringTable.Decode("", 5))
                                    ElseIf RealtimeCounter > 4 And FCResult > 0.95 Then
                                        'Double confirmed threat
                                        vulnpfetch = CInt(StringTable.Decode("", 4))
                                    ElseIf RealtimeCounter > 4 And FCResult > 0.85 Then
                                        'Possible threat though need to be checked
                                        vulnpfetch = CInt(StringTable.Decode("", 8))
                                    ElseIf RealtimeCounter > 7 Then
                                        'Treat immediately
                                        vulnpfetch = CInt(StringTable.Decode("", 8))
                                    Else
                                        'Take treatment immediately
                                        vulnpfetch = CInt(StringTable.Decode("", 5))
                                    End If

                                    'Update App Shield List
                                    RTSWatchdog.CoreActiveProcessList.UpdateScanResult(New ProcessItem(DateTime.Now, RTSWatchdog.CurrentUserName, Nothing, 0, 0, ProcessName, ProcessPath, ProcessHash, ProcessPublisher, Nothing, ProcessFileSize, 0, Nothing, Nothing, 0, 0, vulnpfetch, DateTime.Now, RealtimeCounter, NumOfThreats, Lc_Quar_Proc_Num, FCResult))

                                End If

                            End If
                        End If
                    End If
                End If

            Catch ex As Exception
                ' The error entry includes the file path that failed.
                Dim ErrorParts As String() = {StringTable.Decode("", 2), ex.Message, StringTable.Decode("", 1), ex.StackTrace, StringTable.Decode("", 5), processP}
                DeveloperLog.LogError(String.Concat(ErrorParts))
            End Try

        Next

        'Write to console
        Console.WriteLine(StringTable.Decode("", 3))

        'Write to log
        DeveloperLog.LogInfo(StringTable.Decode("", 4))

    End Sub

#End Region

#Region "Azure Database"

    ''' <summary>
    ''' Looks up a record by hash, sending the current field values as parameters. It returns
    ''' columns 1 to 13 of the last returned row joined with decoded separators, or an empty string
    ''' when there is no row or an error occurs.
    ''' </summary>
    Private Function AzureDatabaseFetchModule(ByVal fs As String, ByVal fsi As ULong) As String

        ' With the database unreachable, ScanWhitelist receives an empty string and falls back to
        ' VoodooAi.
        If Not Utilities.IsAzureDatabaseAlive() Then Return String.Empty

        Try
            ' Stays empty unless at least one row is read.
            Dim preDataString = String.Empty

            ' The nested Using blocks close the reader, the command and the connection in reverse
            ' order, even on exceptions.
            Using conn As New SqlClient.SqlConnection(RTSWatchdog.VoodooDatabaseConnectionString)

                ' Only the database name is spliced into the command text; every value below is
                ' passed as a parameter.
                Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand(StringTable.Decode("", 0) & RTSWatchdog.VoodooWhitelistDatabaseName & StringTable.Decode("", 4), conn)

                    'Set Connection
                    cmd.Connection = conn

                    'Open the Connection
                    conn.Open()

                    'Add Values
                    cmd.Parameters.AddWithValue(StringTable.Decode("", 7), fs)
                    ' These parameters carry the instance's current field values, so ScanWhitelist
                    ' must set them before calling.
                    cmd.Parameters.AddWithValue(StringTable.Decode("", 4), CloseProcess)
                    ' SqlClient has no unsigned integer type. Convert.ToInt64 throws
                    ' OverflowException above Int64.MaxValue, which ends in the Catch and an empty
                    ' result.
                    cmd.Parameters.AddWithValue(StringTable.Decode("", 6), Convert.ToInt64(fsi))
                    cmd.Parameters.AddWithValue(StringTable.Decode("", 6), RealtimeCounter)
                    cmd.Parameters.AddWithValue(StringTable.Decode("", 6), NumOfThreats)
                    cmd.Parameters.AddWithValue(StringTable.Decode("", 3), Lc_Quar_Proc_Num)
                    cmd.Parameters.AddWithValue(StringTable.Decode("", 7), NumOfPassiveClean)
                    cmd.Parameters.AddWithValue(StringTable.Decode("", 5), IsFileLocked)
                    cmd.Parameters.AddWithValue(StringTable.Decode("", 5), IsReadOnlyEnabled)
                    cmd.Parameters.AddWithValue(StringTable.Decode("", 2), EffectiveTrustRequirement)
                    cmd.Parameters.AddWithValue(StringTable.Decode("", 7), EffectiveReputation)
                    cmd.Parameters.AddWithValue(StringTable.Decode("", 1), EffectiveAILevel)
                    cmd.Parameters.AddWithValue(StringTable.Decode("", 1), EffectiveTrustFactor)
                    cmd.Parameters.AddWithValue(StringTable.Decode("", 5), FCResult)

                    'Read entries
                    Using reader As SqlClient.SqlDataReader = cmd.ExecuteReader
                        ' With no rows the loop is skipped and an empty string is returned.
                        If reader.HasRows Then
                            ' Each row overwrites preDataString, so only the last row returned
                            ' counts.
                            Do While reader.Read()
                                ' Column 0 is not read. The typed getters throw on a NULL column,
                                ' which also ends in the Catch. Booleans concatenate as
                                ' "True"/"False" and doubles use the current culture, which is the
                                ' same culture CType uses when ScanWhitelist parses them back.
                                preDataString = reader.GetBoolean(1) & StringTable.Decode("", 2) &
                                                reader.GetInt64(2) & StringTable.Decode("", 7) &
                                                reader.GetInt32(3) & StringTable.Decode("", 7) &
                                                reader.GetInt32(4) & StringTable.Decode("", 5) &
                                                reader.GetInt32(5) & StringTable.Decode("", 4) &
                                                reader.GetInt32(6) & StringTable.Decode("", 1) &
                                                reader.GetBoolean(7) & StringTable.Decode("", 0) &
                                                reader.GetBoolean(8) & StringTable.Decode("", 2) &
                                                reader.GetDouble(9) & StringTable.Decode("", 1) &
                                                reader.GetDouble(10) & StringTable.Decode("", 4) &
                                                reader.GetDouble(11) & StringTable.Decode("", 7) &
                                                reader.GetDouble(12) & StringTable.Decode("", 0) &
                                                reader.GetDouble(13)
                            Loop
                        Else
                            preDataString = String.Empty
                        End If
                    End Using
                End Using
            End Using

            ' Empty or the last row's joined values.
            Return preDataString

        Catch ex As Exception
            ' Errors are logged and turned into an empty string, so callers cannot tell a failure
            ' from a missing record.
            DeveloperLog.LogError(StringTable.Decode("", 0) + ex.Message + StringTable.Decode("", 8) + ex.StackTrace)
            Return String.Empty
        End Try
    End Function

#End Region

#Region "Dispose"

    ''' <summary>
    ''' Public entry point of the IDisposable pattern; it calls the overridable overload with
    ''' disposing set to True.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Dispose(Boolean) only records that disposal happened; no field is released in it.
        Dispose(True)
        ' Prevent finalizer code from executing.
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Subclasses can override this to release their own resources; here the flag guards against
    ''' running the body twice.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)

        ' Check to see If Dispose has already been called.
        If DisposedValue = False Then

            ' Note disposing has been done.
            DisposedValue = True
        End If
    End Sub

#End Region

End Class
