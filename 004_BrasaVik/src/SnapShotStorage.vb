' Stores and reads process snapshot records in one SQLite table, ProcessHistory, inside the
' database file each instance is given. The shared constructor builds the CREATE TABLE text once
' and exposes it. Every instance method opens its own connection through Storage.GetConnection,
' builds a command whose @ parameter names equal the column names, runs it and disposes the
' reader, command and connection before returning. Rows are matched on name, hash, path and parent
' path together, on hash alone, or on path, with or without hash. Only SQLiteException is caught;
' it is logged to DeveloperLog and turned into False, 0, Nothing or a silent return, depending on
' the method.
Imports System.Data.SQLite
Imports System.Globalization
Partial Public Class SnapShotStorage
    ''' <summary>
    ''' Path passed to Storage.GetConnection on every call; it is set once in the constructor and
    ''' never changed, so an instance always works on the same file.
    ''' </summary>
    Private ReadOnly m_filePath As String
    ''' <summary>
    ''' Schema for the 20 columns of ProcessHistory; snapshottimestamp, processname, processpath,
    ''' processhash and parentprocesspath are NOT NULL, so an insert must give those five a value.
    ''' </summary>
    Public Shared ReadOnly CreateTable As String
    ''' <summary>
    ''' Runs once, before the class is first used; {0} is the table name and {1} to {20} are the
    ''' column names in the order listed, so {8} is processname and {20} is vtanalysisresult.
    ''' </summary>
    Shared Sub New()
        ' The same column names are repeated as literals in every method below, so renaming a
        ' column means changing each of those strings as well.
        CreateTable = String.Format(CultureInfo.InvariantCulture, "CREATE TABLE IF NOT EXISTS {0}(" &
    "{1} DATETIME NOT NULL," &
    "{2} TEXT," &
    "{3} TEXT," &
    "{4} INTEGER," &
    "{5} INTEGER," &
    "{6} INTEGER," &
    "{7} INTEGER," &
    "{8} BLOB NOT NULL," &
    "{9} BLOB NOT NULL," &
    "{10} BLOB NOT NULL," &
    "{11} TEXT," &
    "{12} TEXT," &
    "{13} INTEGER," &
    "{14} BLOB NOT NULL," &
    "{15} DATETIME," &
    "{16} INTEGER," &
    "{17} INTEGER," &
    "{18} INTEGER," &
    "{19} REAL," &
    "{20} TEXT);",
"ProcessHistory",
"snapshottimestamp",
"username",
"parentprocessname",
"scanresult",
"filetype",
"userfalsepositive",
"manualallow",
"processname",
"processpath",
"processhash",
"processpublisher",
"processcmdline",
"processfilesize",
"parentprocesspath",
"vtscandate",
"vtthreatsdetected",
"vtenginecount",
"vtfalsepositives",
"vtcomposite",
"vtanalysisresult")
    End Sub
    ''' <summary>
    ''' Only keeps the path; no connection is opened here and CreateTable is not executed.
    ''' </summary>
    Sub New(ByVal filePath As String)
        m_filePath = filePath
    End Sub

    ''' <summary>
    ''' True when at least one row matches the item on all four of name, hash, path and parent path;
    ''' duplicates don't change the answer. A SQLiteException is logged and gives False, the same as
    ''' no match.
    ''' </summary>
    Public Function DoesProcessExists(item As ProcessItem) As Boolean

        Try
            Using connection = Storage.GetConnection(m_filePath)
                Using command = New SQLiteCommand(connection)

                    ' Each placeholder gives both column and parameter, e.g. {1}=@{1} becomes
                    ' processname=@processname, so the four names passed to the helpers below must
                    ' be spelled exactly the same.
                    command.CommandText = String.Format(
                        CultureInfo.InvariantCulture,
                        "SELECT * FROM {0} WHERE {1}=@{1} AND {2}=@{2} AND {3}=@{3} AND {4}=@{4}",
                        "ProcessHistory",
                        "processname",
                        "processhash",
                        "processpath",
                        "parentprocesspath")

                    Storage.SetStringTypeCommandParameters(command, "processname", item.ProcessName)
                    Storage.SetStringTypeCommandParameters(command, "processpath", item.ProcessPath)
                    Storage.SetStringTypeCommandParameters(command, "processhash", item.ProcessHash)
                    Storage.SetStringTypeCommandParameters(command, "parentprocesspath", item.ParentProcessPath)

                    ' reader.Read() is True as soon as a first row exists; its value is taken
                    ' before the Using blocks dispose the reader, command and connection.
                    Using reader = command.ExecuteReader()
                        Return reader.Read()

                    End Using
                End Using
            End Using

        Catch ex As SQLiteException

            DeveloperLog.LogError("Error in Does ProcessHistory Exists : " & ex.Message & vbCrLf & " Stack Trace : " & ex.StackTrace)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserts one new row, stamped with the current time, and never looks for an existing one, so
    ''' the same process is stored again unless DoesProcessExists is checked first. True means
    ''' exactly one row was written.
    ''' </summary>
    Public Function AddProcess(item As ProcessItem) As Boolean

        Try
            Using connection = Storage.GetConnection(m_filePath)
                Using command = New SQLiteCommand(connection)
                    ' All 20 columns are listed, each with an @ placeholder of the same name, and
                    ' the bindings below supply one value per placeholder in no particular order.
                    command.CommandText = String.Format(
                        CultureInfo.InvariantCulture,
                        "INSERT INTO {0} ({1}, {2}, {3}, {4}, {5}, {6}, {7}, {8}, {9}, {10}, {11}, {12}, {13}, {14}, {15}, {16}, {17}, {18}, {19}, {20}) VALUES (@{1}, @{2}, @{3}, @{4}, @{5}, @{6}, @{7}, @{8}, @{9}, @{10}, @{11}, @{12}, @{13}, @{14}, @{15}, @{16}, @{17}, @{18}, @{19}, @{20})",
                        "ProcessHistory",
                "snapshottimestamp",
                "username",
                "parentprocessname",
                "scanresult",
                "filetype",
                "userfalsepositive",
                "manualallow",
                "processname",
                "processpath",
                "processhash",
                "processpublisher",
                "processcmdline",
                "processfilesize",
                "parentprocesspath",
                "vtscandate",
                "vtthreatsdetected",
                "vtenginecount",
                "vtfalsepositives",
                "vtcomposite",
                "vtanalysisresult")

                    ' DateTime.Now is local time, not UTC, so stored timestamps follow the
                    ' machine's time zone.
                    Storage.SetDateTimeTypeCommandParameters(command, "snapshottimestamp", DateTime.Now)
                    Storage.SetStringTypeCommandParameters(command, "username", item.User)
                    ' The item's Action text is kept in the vtanalysisresult column; GetAllProcess
                    ' reads that column back as the action argument.
                    Storage.SetStringTypeCommandParameters(command, "vtanalysisresult", item.Action)
                    Storage.SetIntTypeCommandParameters(command, "filetype", item.FileType)
                    Storage.SetStringTypeCommandParameters(command, "processname", item.ProcessName)
                    Storage.SetStringTypeCommandParameters(command, "processpath", item.ProcessPath)
                    Storage.SetStringTypeCommandParameters(command, "processhash", item.ProcessHash)
                    Storage.SetStringTypeCommandParameters(command, "processpublisher", item.ProcessPublisher)
                    Storage.SetStringTypeCommandParameters(command, "processcmdline", DirectCast(item.CommandLine, String))
                    ' CLng gives the Int64 the INTEGER column takes; a value outside the Int64
                    ' range, such as an unsigned size above 9,223,372,036,854,775,807, throws
                    ' OverflowException, which the SQLiteException handler does not catch.
                    Storage.SetInt64TypeCommandParameters(command, "processfilesize", CLng(item.FileSize))
                    Storage.SetStringTypeCommandParameters(command, "parentprocessname", item.ParentProcessName)
                    Storage.SetStringTypeCommandParameters(command, "parentprocesspath", item.ParentProcessPath)
                    Storage.SetIntTypeCommandParameters(command, "manualallow", item.UserManuallyAllowed)
                    Storage.SetIntTypeCommandParameters(command, "userfalsepositive", item.UserFalsePositive)
                    Storage.SetIntTypeCommandParameters(command, "scanresult", item.ScanResult)
                    Storage.SetDateTimeTypeCommandParameters(command, "vtscandate", item.VTScanDate)
                    Storage.SetIntTypeCommandParameters(command, "vtthreatsdetected", item.VTThreatsDetected)
                    Storage.SetIntTypeCommandParameters(command, "vtenginecount", item.VTEngineCount)
                    Storage.SetIntTypeCommandParameters(command, "vtfalsepositives", item.VTFalsePositives)
                    Storage.SetDoubleTypeCommandParameters(command, "vtcomposite", item.VoodooAiComposite)

                    ' ExecuteNonQuery returns the number of rows changed; a one-row insert gives
                    ' 1, and any other count gives False.
                    Return (command.ExecuteNonQuery() = 1)
                End Using
            End Using

        Catch ex As SQLiteException

            ' A constraint failure, such as a null in a NOT NULL column, also ends up here and
            ' gives False.
            DeveloperLog.LogError("Error in Insert Process : " & ex.Message & vbCrLf & " Stack Trace : " & ex.StackTrace)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the scanresult stored for the item's hash. With no matching row, the 0 set below is
    ''' kept.
    ''' </summary>
    Public Function GetScanResult(item As ProcessItem) As Integer
        Try
            Dim result As Integer = 0 'Unclassified
            Using connection = Storage.GetConnection(m_filePath)
                Using command = New SQLiteCommand(connection)
                    ' {1} is scanresult and {2} is processhash, so the text is SELECT
                    ' scanresult,processhash FROM ProcessHistory WHERE processhash=@processhash;
                    ' only @processhash appears in the query.
                    command.CommandText = String.Format(
                        CultureInfo.InvariantCulture,
                        "SELECT {1},{2} FROM {0} WHERE {2}=@{2}",
                        "ProcessHistory",
                        "scanresult",
                        "processhash")

                    Storage.SetStringTypeCommandParameters(command, "processpath", item.ProcessPath)
                    Storage.SetStringTypeCommandParameters(command, "processhash", item.ProcessHash)

                    Storage.SetIntTypeCommandParameters(command, "scanresult", item.ScanResult)
                    Using reader = command.ExecuteReader()
                        ' Each matching row overwrites result, so the last row the reader yields
                        ' wins: rows with scan results 2 then 5, in that order, give 5. With no
                        ' ORDER BY, SQLite does not fix that order.
                        While reader.Read()
                            If Not reader.IsDBNull(reader.GetOrdinal("processhash")) Then
                                result = reader.GetInt32(reader.GetOrdinal("scanresult"))
                            End If
                        End While
                    End Using
                    Return result
                End Using
            End Using
        Catch ex As SQLiteException
            ' A database error also returns 0, so callers cannot tell it apart from an
            ' unclassified or unknown hash.
            DeveloperLog.LogError("Error in Snapshot Scan Result : " & ex.Message & vbCrLf & " Stack Trace : " & ex.StackTrace)
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Writes the item's hash, publisher, size, scanresult and vt fields onto every row whose
    ''' processpath equals the item's path. No return type is declared, so it returns Object: a
    ''' boxed Boolean after the update, Nothing after a logged SQLiteException.
    ''' </summary>
    Public Function UpdateScanResult(item As ProcessItem)
        Try
            Using connection = Storage.GetConnection(m_filePath)
                Using command = New SQLiteCommand(connection)
                    ' {1} is processpath and appears only in the WHERE clause; {2} to {9} form the
                    ' SET list, e.g. {2}=@{2} becomes processhash=@processhash, so a row keeps its
                    ' path but can take a new hash.
                    command.CommandText = String.Format(
                        CultureInfo.InvariantCulture,
                        "UPDATE {0} SET {2}=@{2}, {3}=@{3}, {4}=@{4}, {5}=@{5}, {6}=@{6}, {7}=@{7}, {8}=@{8}, {9}=@{9} WHERE {1}=@{1}",
                        "ProcessHistory",
                        "processpath",
                        "processhash",
                        "processpublisher",
                        "processfilesize",
                        "scanresult",
                        "vtthreatsdetected",
                        "vtenginecount",
                        "vtfalsepositives",
                        "vtcomposite"
                        )

                    Storage.SetStringTypeCommandParameters(command, "processpath", item.ProcessPath)
                    Storage.SetStringTypeCommandParameters(command, "processhash", item.ProcessHash)
                    Storage.SetStringTypeCommandParameters(command, "processpublisher", item.ProcessPublisher)
                    Storage.SetInt64TypeCommandParameters(command, "processfilesize", CLng(item.FileSize))
                    Storage.SetIntTypeCommandParameters(command, "scanresult", item.ScanResult)
                    Storage.SetIntTypeCommandParameters(command, "vtthreatsdetected", item.VTThreatsDetected)
                    Storage.SetIntTypeCommandParameters(command, "vtenginecount", item.VTEngineCount)
                    Storage.SetIntTypeCommandParameters(command, "vtfalsepositives", item.VTFalsePositives)
                    Storage.SetDoubleTypeCommandParameters(command, "vtcomposite", item.VoodooAiComposite)

                    ' True only when exactly one row changed; no match gives False, and so do
                    ' three rows sharing the path, even though all three were rewritten.
                    Return (command.ExecuteNonQuery() = 1)
                End Using
            End Using

        Catch ex As SQLiteException

            DeveloperLog.LogError("Error in Update Snapshot Scan Result : " & ex.Message & vbCrLf & " Stack Trace : " & ex.StackTrace)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same UPDATE pattern as UpdateScanResult, without publisher and file size. Whatever hash,
    ''' scanresult and vt values the item holds are written to all rows with its path; return value
    ''' and error handling match UpdateScanResult.
    ''' </summary>
    Public Function SetScanResultsToMinusOne(item As ProcessItem)
        Try
            Using connection = Storage.GetConnection(m_filePath)
                Using command = New SQLiteCommand(connection)
                    ' {1} processpath is the match key; {2} to {7} are processhash, scanresult,
                    ' vtthreatsdetected, vtenginecount, vtfalsepositives and vtcomposite.
                    command.CommandText = String.Format(
                        CultureInfo.InvariantCulture,
                        "UPDATE {0} SET {2}=@{2}, {3}=@{3}, {4}=@{4}, {5}=@{5}, {6}=@{6}, {7}=@{7} WHERE {1}=@{1}",
                        "ProcessHistory",
                        "processpath",
                        "processhash",
                        "scanresult",
                        "vtthreatsdetected",
                        "vtenginecount",
                        "vtfalsepositives",
                        "vtcomposite"
                        )

                    Storage.SetStringTypeCommandParameters(command, "processpath", item.ProcessPath)
                    Storage.SetStringTypeCommandParameters(command, "processhash", item.ProcessHash)
                    Storage.SetIntTypeCommandParameters(command, "scanresult", item.ScanResult)
                    Storage.SetIntTypeCommandParameters(command, "vtthreatsdetected", item.VTThreatsDetected)
                    Storage.SetIntTypeCommandParameters(command, "vtenginecount", item.VTEngineCount)
                    Storage.SetIntTypeCommandParameters(command, "vtfalsepositives", item.VTFalsePositives)
                    Storage.SetDoubleTypeCommandParameters(command, "vtcomposite", item.VoodooAiComposite)

                    Return (command.ExecuteNonQuery() = 1)
                End Using
            End Using

        Catch ex As SQLiteException

            DeveloperLog.LogError("Error in Update Snapshot Scan Result : " & ex.Message & vbCrLf & " Stack Trace : " & ex.StackTrace)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Builds one ProcessItem per row, in the order SQLite returns them, replacing each NULL column
    ''' with a default. An empty table gives an empty list; a SQLiteException gives Nothing, so
    ''' callers must handle both.
    ''' </summary>
    Public Function GetAllProcess() As IList(Of ProcessItem)
        Try
            Dim result As IList(Of ProcessItem) = New List(Of ProcessItem)()

            Using connection = Storage.GetConnection(m_filePath)
                Using command = New SQLiteCommand(connection)
                    command.CommandText = String.Format(CultureInfo.InvariantCulture, "SELECT * FROM {0}", "ProcessHistory")

                    Using reader = command.ExecuteReader()
                        While reader.Read()
                            ' A NULL timestamp falls back to the time of reading, so such a row
                            ' looks freshly taken.
                            Dim time = DateTime.Now
                            If Not reader.IsDBNull(reader.GetOrdinal("snapshottimestamp")) Then
                                ' GetDateTime already yields a DateTime, and Convert.ToDateTime
                                ' returns a DateTime argument unchanged, so the format provider
                                ' has no effect here.
                                time = Convert.ToDateTime(reader.GetDateTime(reader.GetOrdinal("snapshottimestamp")),
                                                          CultureInfo.InvariantCulture.DateTimeFormat)
                            End If

                            Dim username = String.Empty
                            If Not reader.IsDBNull(reader.GetOrdinal("username")) Then
                                username = reader.GetString(reader.GetOrdinal("username"))
                            End If

                            Dim action = String.Empty
                            If Not reader.IsDBNull(reader.GetOrdinal("vtanalysisresult")) Then
                                action = reader.GetString(reader.GetOrdinal("vtanalysisresult"))
                            End If

                            ' Numeric columns default to 0 when NULL, the same value the literal 0
                            ' flags and counts use elsewhere.
                            Dim filetype = 0
                            If Not reader.IsDBNull(reader.GetOrdinal("filetype")) Then
                                filetype = reader.GetInt32(reader.GetOrdinal("filetype"))
                            End If

                            Dim processname = String.Empty
                            If Not reader.IsDBNull(reader.GetOrdinal("processname")) Then
                                processname = reader.GetString(reader.GetOrdinal("processname"))
                            End If

                            Dim processpath = String.Empty
                            If Not reader.IsDBNull(reader.GetOrdinal("processpath")) Then
                                processpath = reader.GetString(reader.GetOrdinal("processpath"))
                            End If

                            Dim processamd = String.Empty
                            If Not reader.IsDBNull(reader.GetOrdinal("processhash")) Then
                                processamd = reader.GetString(reader.GetOrdinal("processhash"))
                            End If

                            Dim processpub = String.Empty
                            If Not reader.IsDBNull(reader.GetOrdinal("processpublisher")) Then
                                processpub = reader.GetString(reader.GetOrdinal("processpublisher"))
                            End If

                            Dim processcommandline = String.Empty
                            If Not reader.IsDBNull(reader.GetOrdinal("processcmdline")) Then
                                processcommandline = reader.GetString(reader.GetOrdinal("processcmdline"))
                            End If

                            ' Read as Int64 to match how AddProcess writes it; the CULng at
                            ' construction throws OverflowException for a negative stored size.
                            Dim processfilesize = 0L
                            If Not reader.IsDBNull(reader.GetOrdinal("processfilesize")) Then
                                processfilesize = reader.GetInt64(reader.GetOrdinal("processfilesize"))
                            End If

                            Dim parentprocessname = String.Empty
                            If Not reader.IsDBNull(reader.GetOrdinal("parentprocessname")) Then
                                parentprocessname = reader.GetString(reader.GetOrdinal("parentprocessname"))
                            End If

                            Dim parentprocesspath = String.Empty
                            If Not reader.IsDBNull(reader.GetOrdinal("parentprocesspath")) Then
                                parentprocesspath = reader.GetString(reader.GetOrdinal("parentprocesspath"))
                            End If

                            Dim manualallow = 0
                            If Not reader.IsDBNull(reader.GetOrdinal("manualallow")) Then
                                manualallow = reader.GetInt32(reader.GetOrdinal("manualallow"))
                            End If

                            Dim userfalsepositive = 0
                            If Not reader.IsDBNull(reader.GetOrdinal("userfalsepositive")) Then
                                userfalsepositive = reader.GetInt32(reader.GetOrdinal("userfalsepositive"))
                            End If

                            Dim scanresult = 0
                            If Not reader.IsDBNull(reader.GetOrdinal("scanresult")) Then
                                scanresult = reader.GetInt32(reader.GetOrdinal("scanresult"))
                            End If

                            ' vtscandate has no NOT NULL constraint, so a missing scan date
                            ' becomes the current time rather than an empty value.
                            Dim vtscandate = DateTime.Now
                            If Not reader.IsDBNull(reader.GetOrdinal("vtscandate")) Then
                                vtscandate = Convert.ToDateTime(reader.GetDateTime(reader.GetOrdinal("vtscandate")),
                                                                CultureInfo.InvariantCulture.DateTimeFormat)
                            End If

                            Dim vtthreats = 0
                            If Not reader.IsDBNull(reader.GetOrdinal("vtthreatsdetected")) Then
                                vtthreats = reader.GetInt32(reader.GetOrdinal("vtthreatsdetected"))
                            End If

                            Dim vtengine = 0
                            If Not reader.IsDBNull(reader.GetOrdinal("vtenginecount")) Then
                                vtengine = reader.GetInt32(reader.GetOrdinal("vtenginecount"))
                            End If

                            Dim vtfp As Integer = 0
                            If Not reader.IsDBNull(reader.GetOrdinal("vtfalsepositives")) Then
                                vtfp = reader.GetInt32(reader.GetOrdinal("vtfalsepositives"))
                            End If

                            Dim vtcomposite = 0.0
                            If Not reader.IsDBNull(reader.GetOrdinal("vtcomposite")) Then
                                vtcomposite = Convert.ToDouble(reader.GetDouble(reader.GetOrdinal("vtcomposite")),
                                      CultureInfo.InvariantCulture.NumberFormat)
                            End If

                            ' The arguments are positional and must follow the ProcessItem
                            ' constructor's order; the two literal 0 values fill slots that are
                            ' not read from the table.
                            result.Add(New ProcessItem(time, username, action, filetype, 0, processname,
                                                       processpath, processamd, processpub, processcommandline, CULng(processfilesize),
                                                       0, parentprocessname, parentprocesspath, manualallow, userfalsepositive,
                                                       scanresult, vtscandate, vtthreats, vtengine, vtfp, vtcomposite))
                        End While
                    End Using

                End Using

                ' Returning inside the Using still disposes the connection before the list reaches
                ' the caller.
                Return result
            End Using

        Catch ex As SQLiteException

            DeveloperLog.LogError("Error In GetSpecific ProcessHistory : " & ex.Message & vbCrLf & " Stack Trace : " & ex.StackTrace)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Declares 17 columns, where only snapshottimestamp is typed DateTime and the rest default to
    ''' String. Fill then loads every row, matching result columns to table columns by name; columns
    ''' not declared here, such as username, manualallow and userfalsepositive, are added with types
    ''' taken from the reader.
    ''' </summary>
    Public Function GetAllProcessesTable() As DataTable
        Try

            Using table As New DataTable()
                table.Columns.Add("snapshottimestamp", GetType(DateTime))
                table.Columns.Add("processhash")
                table.Columns.Add("processpublisher")
                table.Columns.Add("filetype")
                table.Columns.Add("parentprocessname")
                table.Columns.Add("processname")
                table.Columns.Add("processfilesize")
                table.Columns.Add("parentprocesspath")
                table.Columns.Add("processcmdline")
                table.Columns.Add("scanresult")
                table.Columns.Add("vtenginecount")
                table.Columns.Add("vtfalsepositives")
                table.Columns.Add("vtanalysisresult")
                table.Columns.Add("vtcomposite")
                table.Columns.Add("vtthreatsdetected")
                table.Columns.Add("vtscandate")
                table.Columns.Add("processpath")

                Using connection = Storage.GetConnection(m_filePath)
                    Using command = New SQLiteCommand(connection)
                        command.CommandText = String.Format(CultureInfo.InvariantCulture, "SELECT * FROM {0}", "ProcessHistory")

                        ' The adapter is disposed right after Fill, but the rows it loaded stay in
                        ' table.
                        Using sdarray = New SQLiteDataAdapter(command)
                            sdarray.Fill(table)
                        End Using
                    End Using


                    Return table
                End Using
            End Using

        Catch ex As SQLiteException

            ' Nothing on a database error, so a caller must check before binding or iterating.
            DeveloperLog.LogError("Error Getting all ProcessHistory : " & ex.Message & vbCrLf & " Stack Trace : " & ex.StackTrace)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes every row whose path and hash both match, so all duplicate snapshots of that process
    ''' go at once. The affected row count is discarded, so a miss is silent.
    ''' </summary>
    Public Sub RemoveProcess(item As ProcessItem)
        Try
            Using connection = Storage.GetConnection(m_filePath)
                Using command = New SQLiteCommand(connection)
                    command.CommandText = String.Format(CultureInfo.InvariantCulture, "DELETE FROM {0} WHERE {1}=@{1} and {2}=@{2}",
                                                        "ProcessHistory",
                                                        "processpath",
                                                        "processhash")

                    Storage.SetStringTypeCommandParameters(command, "processpath", item.ProcessPath)
                    Storage.SetStringTypeCommandParameters(command, "processhash", item.ProcessHash)
                    command.ExecuteNonQuery()

                    ' Returning from inside the Using blocks still disposes the command and
                    ' connection.
                    Return

                End Using
            End Using

        Catch ex As SQLiteException
            DeveloperLog.LogError("Error in SnapShot Removing Process : " & ex.Message & " StackTrace : " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Removes all rows but keeps the table and its schema, so AddProcess works again right away.
    ''' </summary>
    Public Sub ClearAll()
        Try
            Using connection = Storage.GetConnection(m_filePath)
                Using command = New SQLiteCommand(connection)
                    command.CommandText = String.Format(CultureInfo.InvariantCulture, "DELETE FROM {0}",
                                                        "ProcessHistory")

                    command.ExecuteNonQuery()

                    Return

                End Using
            End Using
        Catch ex As SQLiteException
            ' Errors are only logged, so a caller cannot tell a failed clear from a successful
            ' one.
            DeveloperLog.LogError("Error in SnapShot Deleting All  : " & ex.Message & " StackTrace : " & ex.StackTrace)
        End Try
    End Sub
End Class
