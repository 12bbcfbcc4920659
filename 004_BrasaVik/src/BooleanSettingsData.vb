' Describes a Boolean setting: it registers Boolean as its expected type with the base class and
' keeps a default, which is False when omitted.
Imports System.Runtime.InteropServices
Public Class BooleanSettingsData
    Inherits SettingsItemData

    Private ReadOnly _defaultValue As Boolean

    Public Sub New(Optional defaultValue As Boolean = False)
        MyBase.New(GetType(Boolean))
        _defaultValue = defaultValue
    End Sub

    Public Overrides ReadOnly Property DefaultValue As Object
        Get
            Return _defaultValue
        End Get
    End Property

End Class
