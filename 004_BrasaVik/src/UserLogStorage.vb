' Stores per-user log entries in an SQLite table and reads them back. UserLogItem is a
' serializable record whose values are set only through its constructor. For each call,
' UserLogStorage opens a fresh connection to its database file through Storage.GetConnection and
' builds the SQL from the table and column names held by Storage. It binds every value as an
' @-parameter named after its column. Rows are added one at a time, fetched by SID and deleted by
' SID.
Imports System.Globalization
Imports System.Data.SQLite
Imports System.Runtime.Serialization

<DataContract()> _
Public Class UserLogItem
    ''' <summary>
    ''' Arguments map in order to DateTime, SID, Action, Process, Path and Hash, which is the same
    ''' order as the table columns.
    ''' </summary>
    Public Sub New(dateTime__1 As DateTime, sid__2 As String, action__3 As String, processName__4 As String, processPath__5 As String, processHash__6 As String)
        DateTime = dateTime__1
        SID = sid__2
        Action = action__3
        Process = processName__4
        Path = processPath__5
        Hash = processHash__6
    End Sub

    ''' <summary>
    ''' The setters are private, so code outside the class can read these values but cannot change
    ''' them after construction.
    ''' </summary>
    <DataMember> _
    Public Property DateTime As DateTime
        Get
            Return m_DateTime
        End Get
        Private Set(value As DateTime)
            m_DateTime = value
        End Set
    End Property
    Private m_DateTime As DateTime

    <DataMember> _
    Public Property SID As String
        Get
            Return m_SID
        End Get
        Private Set(value As String)
            m_SID = value
        End Set
    End Property
    Private m_SID As String

    <DataMember> _
    Public Property Action As String
        Get
            Return m_Action
        End Get
        Private Set(value As String)
            m_Action = value
        End Set
    End Property
    Private m_Action As String

    <DataMember> _
    Public Property Process As String
        Get
            Return m_Process
        End Get
        Private Set(value As String)
            m_Process = value
        End Set
    End Property
    Private m_Process As String

    <DataMember> _
    Public Property Path As String
        Get
            Return m_Path
        End Get
        Private Set(value As String)
            m_Path = value
        End Set
    End Property
    Private m_Path As String

    <DataMember> _
    Public Property Hash As String
        Get
            Return m_Hash
        End Get
        Private Set(value As String)
            m_Hash = value
        End Set
    End Property
    Private m_Hash As String
End Class

Public Class UserLogStorage
    ''' <summary>
    ''' The schema text is built once. The date column is DATETIME and the other five columns are
    ''' TEXT, in constructor-argument order. The statement is not conditional, so running it when
    ''' the table already exists raises an error.
    ''' </summary>
    Public Shared ReadOnly CreateTable As String = String.Format(CultureInfo.InvariantCulture, _
        "CREATE TABLE {0} ( {1} DATETIME, {2} TEXT, {3} TEXT, {4} TEXT, {5} TEXT, {6} TEXT );", Storage.UserLogTableName, _
        Storage.DateTimeColumnName, Storage.SidColumnName, Storage.ActionColumnName, Storage.ProcessNameColumnName, Storage.ProcessPathColumnName, Storage.ProcessHashColumnName)
    Private ReadOnly dbfile As String

    Public Sub New(filePath As String)
        dbfile = filePath
    End Sub

    ''' <summary>
    ''' A connection is opened and disposed for each insert, and the values go through parameters
    ''' rather than into the SQL text.
    ''' </summary>
    Public Function AddUserLog(item As UserLogItem) As Boolean
        Using con As SQLiteConnection = Storage.GetConnection(dbfile)
            Using command As SQLiteCommand = New SQLiteCommand(con)
                ' Each @ placeholder is the column name itself, so the names passed to the Set
                ' helpers below must match them.
                command.CommandText = String.Format(CultureInfo.InvariantCulture, "INSERT INTO {0} ({1}, {2}, {3}, {4}, {5}, {6}) VALUES (@{1}, @{2}, @{3}, @{4}, @{5}, @{6});", _
                    Storage.UserLogTableName, Storage.DateTimeColumnName, Storage.SidColumnName, Storage.ActionColumnName, Storage.ProcessNameColumnName, Storage.ProcessPathColumnName, Storage.ProcessHashColumnName)

                Storage.SetDateTimeTypeCommandParameters(command, Storage.DateTimeColumnName, item.DateTime)
                Storage.SetStringTypeCommandParameters(command, Storage.SidColumnName, item.SID)
                Storage.SetStringTypeCommandParameters(command, Storage.ActionColumnName, item.Action)
                Storage.SetStringTypeCommandParameters(command, Storage.ProcessNameColumnName, item.Process)
                Storage.SetStringTypeCommandParameters(command, Storage.ProcessPathColumnName, item.Path)
                Storage.SetStringTypeCommandParameters(command, Storage.ProcessHashColumnName, item.Hash)

                ' The result is True only when exactly one row was inserted.
                Return command.ExecuteNonQuery() = 1
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns an empty list, not Nothing, when no row has the given SID.
    ''' </summary>
    Public Function GetUserLog(sid__1 As String) As IList(Of UserLogItem)
        Dim result As IList(Of UserLogItem) = New List(Of UserLogItem)()
        Using con As SQLiteConnection = Storage.GetConnection(dbfile)
            Using command As SQLiteCommand = New SQLiteCommand(con)
                ' Rows match only when the stored SID text is exactly equal to the given value.
                command.CommandText = String.Format( _
                    CultureInfo.InvariantCulture, "SELECT * FROM {0} WHERE {1}=@{1}", Storage.UserLogTableName, Storage.SidColumnName)
                Storage.SetStringTypeCommandParameters(command, Storage.SidColumnName, sid__1)

                Using reader As SQLiteDataReader = command.ExecuteReader()
                    While reader.Read
                        ' Columns are found by name through GetOrdinal, so the column order that
                        ' SELECT * returns does not matter.
                        result.Add(New UserLogItem(reader.GetDateTime(reader.GetOrdinal(Storage.DateTimeColumnName)), reader.GetString(reader.GetOrdinal(Storage.SidColumnName)), reader.GetString( _
                            reader.GetOrdinal(Storage.ActionColumnName)), reader.GetString(reader.GetOrdinal(Storage.ProcessNameColumnName)), reader.GetString(reader.GetOrdinal(Storage.ProcessPathColumnName)), reader.GetString(reader.GetOrdinal(Storage.ProcessHashColumnName))))
                    End While
                End Using
            End Using
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Removes every row for the SID. The affected-row count is discarded, so an unknown SID raises
    ''' no error.
    ''' </summary>
    Public Sub ClearUserLog(sid__1 As String)
        Using con As SQLiteConnection = Storage.GetConnection(dbfile)
            Using command As SQLiteCommand = New SQLiteCommand(con)
                command.CommandText = String.Format(CultureInfo.InvariantCulture, "DELETE FROM {0} WHERE {1}=@{1}", Storage.UserLogTableName, Storage.SidColumnName)
                Storage.SetStringTypeCommandParameters(command, Storage.SidColumnName, sid__1)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
