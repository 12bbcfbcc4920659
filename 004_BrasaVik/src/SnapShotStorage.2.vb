Imports System.Data.SQLite
Imports System.Globalization

Public Class SnapShotStorage

    Private ReadOnly _fullFilePath As String


    Public Shared ReadOnly CreateTable As String =
        String.Format(CultureInfo.InvariantCulture,
         StorageResources.CreateSnapShotTable, StorageResources.ProcessName, StorageResources.String,
        StorageResources.ProcessPath, StorageResources.String, StorageResources.ProcessHash)

    Public Sub New(ByVal filePath As String)
        Me._fullFilePath = filePath
    End Sub

    Public Function DoesProcessExists(item As ProcessItem) As Boolean
        Dim processAvailable As IList(Of ProcessItem) = New List(Of ProcessItem)()

        Using connection As SQLiteConnection = Storage.GetConnection(Me._fullFilePath)
            Using command As New SQLiteCommand(connection)
                command.CommandText =
                    String.Format(CultureInfo.InvariantCulture,
                        StorageResources.GetAllRecordsForCriteria, StorageResources.TableNameSnapShot,
                        StorageResources.ProcessPath, StorageResources.ProcessHash)

                Storage.SetStringTypeCommandParameters(command, StorageResources.ProcessPath, item.ProcessPath)
                Storage.SetStringTypeCommandParameters(command, StorageResources.ProcessHash, item.ProcessHash)

                Using reader As SQLiteDataReader = command.ExecuteReader()
                    Return reader.Read()
                End Using
            End Using
        End Using
    End Function

    Public Function AddProcess(ByVal item As ProcessItem) As Boolean
        If Not Me.DoesProcessExists(item) Then
            Using connection As SQLiteConnection = Storage.GetConnection(Me._fullFilePath)
                Using command As New SQLiteCommand(connection)
                    command.CommandText =
                    String.Format(CultureInfo.InvariantCulture,
                     StorageResources.InsertRecord,
                     StorageResources.TableNameSnapShot,
                    StorageResources.ProcessName,
                    StorageResources.ProcessPath,
                    StorageResources.ProcessHash,
                    StorageResources.DateCreated)

                    Storage.SetDateTypeCommandParameters(command, StorageResources.DateCreated, DateTime.Now)
                    Storage.SetStringTypeCommandParameters(command, StorageResources.ProcessName, item.ProcessName)
                    Storage.SetStringTypeCommandParameters(command, StorageResources.ProcessPath, item.ProcessPath)
                    Storage.SetStringTypeCommandParameters(command, StorageResources.ProcessHash, item.ProcessHash)

                    Return command.ExecuteNonQuery() = 1
                End Using
            End Using
        End If

        Return False
    End Function

    Public Function GetAllProcess() As IList(Of ProcessItem)
        Dim processAvailable As IList(Of ProcessItem) = New List(Of ProcessItem)()

        Using connection As SQLiteConnection = Storage.GetConnection(Me._fullFilePath)
            Using command As New SQLiteCommand(connection)
                command.CommandText =
                    String.Format(CultureInfo.InvariantCulture,
                        StorageResources.GetAllRecords, StorageResources.ProcessPath)

                Using reader As SQLiteDataReader = command.ExecuteReader()
                    Do While reader.Read()
                        processAvailable.Add(New ProcessItem(0,
                                reader.GetString(reader.GetOrdinal(StorageResources.ProcessPath)),
                                reader.GetString(reader.GetOrdinal(StorageResources.ProcessPath)),
                                reader.GetString(reader.GetOrdinal(StorageResources.ProcessName)),
                                Nothing))
                    Loop

                    Return processAvailable
                End Using
            End Using
        End Using
    End Function

    Public Sub RemoveProcess(ByVal item As ProcessItem)
        Using connection As SQLiteConnection = Storage.GetConnection(Me._fullFilePath)
            Using command As New SQLiteCommand(connection)
                command.CommandText =
                        String.Format(CultureInfo.InvariantCulture,
                            StorageResources.DeleteRecord, StorageResources.ProcessPath, StorageResources.String)

                Storage.SetStringTypeCommandParameters(command, StorageResources.ProcessPath, item.ProcessPath)
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub
End Class
