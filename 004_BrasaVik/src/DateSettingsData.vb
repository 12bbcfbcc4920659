''' <summary>
''' Describes a Date setting: it registers Date as its type and keeps a default; omitting it gives
''' Date's zero value.
''' </summary>
Public Class DateSettingsData
    Inherits SettingsItemData

    Private ReadOnly _defaultValue As Date

    Public Sub New(Optional defaultValue As Date = Nothing)
        MyBase.New(GetType(Date))
        _defaultValue = defaultValue
    End Sub

    Public Overrides ReadOnly Property DefaultValue As Object
        Get
            Return _defaultValue
        End Get
    End Property

End Class
