''' <summary>
''' The program's settings, kept in the settings storage (SQLite) in the program's folder. The file and its table
''' are created before the first reader; a key not stored yet reads as its type's default.
''' </summary>
Public NotInheritable Class VSSettings

    Public Shared Property FilePath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VSSettings")

    Private Shared ReadOnly SyncRoot As New Object

    Private Shared Function Open() As SettingsStorage
        SyncLock SyncRoot
            If Not IO.File.Exists(FilePath) Then Storage.InitializeSettingsFileSchema(FilePath)
        End SyncLock
        Return New SettingsStorage(FilePath)
    End Function

    Private Shared Function Read(key As String, data As SettingsItemData) As Object
        Dim settings As SettingsStorage = Open()
        Return If(settings.IsKeyAvailable(key), settings(key), data.DefaultValue)
    End Function

    Public Shared Property StringItem(key As String) As String
        Get
            Return Read(key, New StringSettingsData())
        End Get
        Set(value As String)
            Open().SetValue(key, value)
        End Set
    End Property

    Public Shared Property BooleanItem(key As String) As Boolean
        Get
            Return Read(key, New BooleanSettingsData())
        End Get
        Set(value As Boolean)
            Open().SetValue(key, value)
        End Set
    End Property

    Public Shared Property IntegerItem(key As String) As Integer
        Get
            Return Read(key, New IntegerSettingsData())
        End Get
        Set(value As Integer)
            Open().SetValue(key, value)
        End Set
    End Property

    Public Shared Property DateTimeItem(key As String) As Date
        Get
            Return Read(key, New DateSettingsData())
        End Get
        Set(value As Date)
            Open().SetValue(key, value)
        End Set
    End Property

    ''' <summary>
    ''' Clears every setting: the file is created anew
    ''' </summary>
    Public Shared Sub Reset()
        SyncLock SyncRoot
            Storage.InitializeSettingsFileSchema(FilePath)
        End SyncLock
    End Sub
End Class
