' Describes a String setting: it registers String as its expected type for validation and keeps a
' default, which is Nothing unless one is given.
Imports System.Runtime.InteropServices
Public Class StringSettingsData
    Inherits SettingsItemData

    Private ReadOnly _defaultValue As String

    Public Sub New(Optional defaultValue As String = Nothing)
        MyBase.New(GetType(String))
        _defaultValue = defaultValue
    End Sub

    Public Overrides ReadOnly Property DefaultValue As Object
        Get
            Return _defaultValue
        End Get
    End Property

End Class
