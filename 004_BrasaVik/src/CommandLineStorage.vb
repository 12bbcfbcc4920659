' Keeps command-line strings in an SQLite database file. Every public method opens its own
' connection through Storage.GetConnection for the path given at construction. It runs one
' statement and disposes the command and the connection before returning. Table and column names
' are formatted into the SQL text from Strs entries. The item value is passed as a bound parameter
' through Storage.SetStringTypeCommandParameters.
Imports System.Globalization
Imports System.Data.SQLite

Partial Public Class CommandLineStorage
    Private ReadOnly _filePath As String

    Public Shared ReadOnly CreateTable As String

    Shared Sub New()
        ' Runs once per type before first use, and formatting with the invariant culture keeps the
        ' text the same whatever the machine locale.
        CreateTable = String.Format(CultureInfo.InvariantCulture, Strs._176, Strs._177, Strs._178)
    End Sub

    Public Sub New(filePath As String)
        _filePath = filePath
    End Sub

    Public Function AddCommandLine(item As String) As Boolean
        ' An item that the lookup finds is not inserted again, and the call returns False; the
        ' check and the insert run on separate connections.
        If DoesCommandLineExists(item) Then Return False
        Using connection As SQLiteConnection = Storage.GetConnection(_filePath)
            Using command As New SQLiteCommand(connection)
                command.CommandText = String.Format(CultureInfo.InvariantCulture, "INSERT INTO {0} ({1}) VALUES (?)", Strs._173, Strs._177)
                Storage.SetStringTypeCommandParameters(command, Strs._174, item)
                ' True only when exactly one row was affected.
                Return command.ExecuteNonQuery() = 1
            End Using
        End Using
    End Function

    Public Function DoesCommandLineExists(item As String) As Boolean
        Using connection As SQLiteConnection = Storage.GetConnection(_filePath)
            Using command As New SQLiteCommand(connection)
                command.CommandText = String.Format(CultureInfo.InvariantCulture, "SELECT * FROM {0} WHERE {1} = ?", Strs._178, Strs._177)
                Storage.SetStringTypeCommandParameters(command, Strs._177, item)
                Using reader = command.ExecuteReader()
                    ' True as soon as one matching row exists; no later rows are read.
                    Return reader.Read()
                End Using
            End Using
        End Using
    End Function

    Public Function GetAllCommandLines() As IList(Of String)
        Dim applications As IList(Of String) = New List(Of String)()
        Using connection As SQLiteConnection = Storage.GetConnection(_filePath)
            Using command = New SQLiteCommand(connection)
                command.CommandText = String.Format(CultureInfo.InvariantCulture, "SELECT * FROM {0}", Strs._178)
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        applications.Add(New String(reader.GetString(reader.GetOrdinal(Strs._177)).ToCharArray()))
                    End While
                End Using
            End Using
            Return applications
        End Using
    End Function

    Public Sub RemoveItem(item As String)
        Using connection As SQLiteConnection = Storage.GetConnection(_filePath)
            Using command As New SQLiteCommand(connection)
                command.CommandText = String.Format(CultureInfo.InvariantCulture, "DELETE FROM {0} WHERE {1} = ?", Strs._174, Strs._177)
                Storage.SetStringTypeCommandParameters(command, Strs._177, item)
                ' The affected-row count is ignored, so removing an item that is not stored gives
                ' no error.
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class
