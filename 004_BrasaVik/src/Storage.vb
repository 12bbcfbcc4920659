Imports System.Data.SQLite
Imports System.IO

Public Class Storage

    ' The user log table and its columns
    Public Const UserLogTableName As String = "UserLog"
    Public Const DateTimeColumnName As String = "DateTime"
    Public Const SidColumnName As String = "Sid"
    Public Const ActionColumnName As String = "Action"
    Public Const ProcessNameColumnName As String = "ProcessName"
    Public Const ProcessPathColumnName As String = "ProcessPath"
    Public Const ProcessHashColumnName As String = "ProcessHash"

    ''' <summary>
    ''' Initializes the sqlite database file
    ''' </summary>
    Public Shared Function InitializeUserLogFileSchema(ByVal userLogFileFullPath As String) As Boolean
        Return InitializeStorageFile(userLogFileFullPath, UserLogStorage.CreateTable)
    End Function

    ''' <summary>
    ''' Initializes the sqlite database file
    ''' </summary>
    Public Shared Function InitializeSettingsFileSchema(ByVal settingsFileFullPath As String) As Boolean
        Return InitializeStorageFile(settingsFileFullPath, SettingsStorage.CreateTable)
    End Function

    ''' <summary>
    ''' Initializes the sqlite database file
    ''' </summary>
    Public Shared Function InitializeSnapShotFileSchema(ByVal snapshotFileFullPath As String) As Boolean
        Return InitializeStorageFile(snapshotFileFullPath, SnapShotStorage.CreateTable)
    End Function

    ''' <summary>
    ''' Initializes the sqlite database file
    ''' </summary>
    Public Shared Function InitializeCommandLineFileSchema(commandlineFileFullPath As String) As Boolean
        Return InitializeStorageFile(commandlineFileFullPath, CommandLineStorage.CreateTable)
    End Function

    ''' <summary>
    ''' Initializes the sqlite database file. The quarantine log keeps the fields of the user log; the
    ''' quarantine storage's own SQL is hidden, so the user log's table serves.
    ''' </summary>
    Public Shared Function InitializeQuarantineFileSchema(quarantineFileFullPath As String) As Boolean
        Return InitializeStorageFile(quarantineFileFullPath, UserLogStorage.CreateTable)
    End Function

    ''' <summary>
    ''' Initializes the sqlite database file
    ''' </summary>
    ''' <param name="fullFilePath">Full file path</param>
    ''' <param name="createTemplate">The SQL command to execute to create the table or column</param>
    Private Shared Function InitializeStorageFile(ByVal fullFilePath As String, ByVal createTemplate As String) As Boolean
        Try
            If File.Exists(fullFilePath) Then
                File.Delete(fullFilePath)
            End If

            Dim connectionString As String = BuildConnectionString(fullFilePath)

            Using connection As New SQLiteConnection(connectionString)
                connection.SetPassword(StorageResources.Desk)
                connection.Open()

                Using command As SQLiteCommand = connection.CreateCommand()
                    command.CommandText = createTemplate
                    command.ExecuteNonQuery()
                End Using
            End Using

            Return True
        Catch ex As SQLiteException
            ' Error creating database. Also delete file
            File.Delete(fullFilePath)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds connection string
    ''' </summary>
    ''' <param name="fullFilePath">Path to sqlite db file</param>
    Public Shared Function BuildConnectionString(ByVal fullFilePath As String) As String
        Return StorageResources.DatasourceKey & fullFilePath & StorageResources.VersionKey
    End Function

    ''' <summary>
    ''' Return sqlite connection
    ''' </summary>
    ''' <param name="fullFilePath">Path to sqlite db file</param>
    Public Shared Function GetConnection(ByVal fullFilePath As String) As SQLiteConnection
        Dim connectionString As String = BuildConnectionString(fullFilePath)

        Dim connection As New SQLiteConnection(connectionString)
        connection.SetPassword(StorageResources.Desk)
        connection.Open()

        Return connection
    End Function

    ''' <summary>
    ''' Sets command parameters for string data type
    ''' </summary>
    ''' <param name="command">Command object</param>
    ''' <param name="parameterName">Column name which takes care of this parameter</param>
    ''' <param name="data">Data which is to be populated into DB</param>
    Public Shared Sub SetStringTypeCommandParameters(ByVal command As SQLiteCommand, ByVal parameterName As String, ByVal data As String)
        Dim parameter As SQLiteParameter
        parameter = command.Parameters.Add(parameterName, DbType.[String])
        parameter.Value = If(String.IsNullOrEmpty(data), String.Empty, data)
    End Sub

    ''' <summary>
    ''' Sets command parameters for integer data type
    ''' </summary>
    ''' <param name="command">Command object</param>
    ''' <param name="parameterName">Column name which takes care of this parameter</param>
    ''' <param name="data">Data which is to be populated into DB</param>
    Public Shared Sub SetIntTypeCommandParameters(ByVal command As SQLiteCommand, ByVal parameterName As String, ByVal data As Integer)
        Dim parameter As SQLiteParameter
        parameter = command.Parameters.Add(parameterName, DbType.Int32)
        parameter.Value = data
    End Sub

    ''' <summary>
    ''' Sets command parameters for 64-bit integer data type
    ''' </summary>
    ''' <param name="command">Command object</param>
    ''' <param name="parameterName">Column name which takes care of this parameter</param>
    ''' <param name="data">Data which is to be populated into DB</param>
    Public Shared Sub SetInt64TypeCommandParameters(ByVal command As SQLiteCommand, ByVal parameterName As String, ByVal data As Long)
        Dim parameter As SQLiteParameter
        parameter = command.Parameters.Add(parameterName, DbType.Int64)
        parameter.Value = data
    End Sub

    ''' <summary>
    '''  Sets command parameters for date time data type
    ''' </summary>
    ''' <param name="command">Command object</param>
    ''' <param name="parameterName">Column name which takes care of this parameter</param>
    ''' <param name="data">Data which is to be populated into DB</param>
    Friend Shared Sub SetDateTimeTypeCommandParameters(ByVal command As SQLiteCommand, ByVal parameterName As String, ByVal data As DateTime)
        Dim parameter As SQLiteParameter
        parameter = command.Parameters.Add(parameterName, DbType.DateTime)
        parameter.Value = data
    End Sub

    ''' <summary>
    '''  Sets command parameters for Double data type
    ''' </summary>
    ''' <param name="command">Command object</param>
    ''' <param name="parameterName">Column name which takes care of this parameter</param>
    ''' <param name="data">Data which is to be populated into DB</param>
    Public Shared Sub SetDoubleTypeCommandParameters(ByVal command As SQLiteCommand, ByVal parameterName As String, ByVal data As Double)
        Dim parameter As SQLiteParameter
        parameter = command.Parameters.Add(parameterName, DbType.Double)
        parameter.Value = data
    End Sub

End Class
