' Writes and reads quarantine log entries in an SQLite file whose path is fixed at construction.
' Each method opens its own connection through Storage.GetConnection, builds a parameterized
' command, and disposes both before returning, so no connection is kept between calls. Values are
' bound through the Storage parameter helpers rather than placed in the SQL text.
Imports System.Data.SQLite
Imports System.Globalization

Public Class QuarantineStorage
    Private ReadOnly m_filePath As String

    ''' <summary>
    ''' Formatted once, with the invariant culture, when the class is first used; it holds the table
    ''' definition for this store.
    ''' </summary>
    Public Shared ReadOnly CreateTable As String = String.Format(CultureInfo.InvariantCulture, "", "", "", "", "", "", "", "")

    Public Sub New(ByVal filePath As String)
        Me.m_filePath = filePath
    End Sub

    ''' <summary>
    ''' Binds six fields of the entry (time, SID, action, process, path, hash) and returns True only
    ''' when exactly one row is affected, so zero or several rows both give False.
    ''' </summary>
    Public Function AddQuarantineLog(ByVal item As UserLogItem) As Boolean
        Using connection As SQLiteConnection = Storage.GetConnection(Me.m_filePath)
            Using command As New SQLiteCommand(connection)
                command.CommandText = String.Format(CultureInfo.InvariantCulture, "", "", "", "", "", "", "", "")
                Storage.SetDateTimeTypeCommandParameters(command, "", item.DateTime)
                Storage.SetStringTypeCommandParameters(command, "", item.SID)
                Storage.SetStringTypeCommandParameters(command, "", item.Action)
                Storage.SetStringTypeCommandParameters(command, "", item.Process)
                Storage.SetStringTypeCommandParameters(command, "", item.Path)
                Storage.SetStringTypeCommandParameters(command, "", item.Hash)
                Return command.ExecuteNonQuery() = 1
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Gets the entries for one SID; when none match, the list comes back empty rather than
    ''' Nothing.
    ''' </summary>
    Public Function GetQuarantineLog(ByVal sid__1 As String) As IList(Of UserLogItem)
        Dim items As IList(Of UserLogItem) = New List(Of UserLogItem)()
        Using connection As SQLiteConnection = Storage.GetConnection(Me.m_filePath)
            Using command As New SQLiteCommand(connection)
                command.CommandText = String.Format(CultureInfo.InvariantCulture, "", "", "")
                Storage.SetStringTypeCommandParameters(command, "", sid__1)
                Using reader As SQLiteDataReader = command.ExecuteReader()
                    While reader.Read()
                        ' Columns are looked up by name on every row; a NULL in any of them makes
                        ' GetDateTime or GetString throw, which ends the whole read.
                        items.Add(New UserLogItem(reader.GetDateTime(reader.GetOrdinal("")), reader.GetString(reader.GetOrdinal("")), reader.GetString(reader.GetOrdinal("")), reader.GetString(reader.GetOrdinal("")), reader.GetString(reader.GetOrdinal("")), reader.GetString(reader.GetOrdinal(""))))
                    End While
                End Using
            End Using
            Return items
        End Using
    End Function

    ''' <summary>
    ''' Only item.Path is bound, so rows can be told apart by path alone; the affected-row count is
    ''' discarded, so a call that matches nothing is not reported.
    ''' </summary>
    Public Sub RemoveItem(ByVal item As UserLogItem)
        Using connection As SQLiteConnection = Storage.GetConnection(Me.m_filePath)
            Using command As New SQLiteCommand(connection)
                command.CommandText = String.Format(CultureInfo.InvariantCulture, "", "", "")
                Storage.SetStringTypeCommandParameters(command, "", item.Path)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class
