' Describes an Integer setting: it registers Integer as its expected type for validation and
' returns its default, zero when omitted, boxed as Object.
Imports System.Runtime.InteropServices
Public Class IntegerSettingsData
    Inherits SettingsItemData

    Private ReadOnly _defaultValue As Integer

    Public Sub New(Optional defaultValue As Integer = 0)
        MyBase.New(GetType(Integer))
        _defaultValue = defaultValue
    End Sub

    Public Overrides ReadOnly Property DefaultValue As Object
        Get
            Return _defaultValue
        End Get
    End Property

End Class
