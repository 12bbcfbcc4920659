' Describes a Double setting: it registers Double as its expected type for validation and returns
' its default, zero when omitted, boxed as Object.
Imports System.Runtime.InteropServices
Public Class DoubleSettingsData
    Inherits SettingsItemData

    Private ReadOnly _defaultValue As Double

    Public Sub New(Optional defaultValue As Double = 0)
        MyBase.New(GetType(Double))
        _defaultValue = defaultValue
    End Sub

    Public Overrides ReadOnly Property DefaultValue As Object
        Get
            Return _defaultValue
        End Get
    End Property

End Class
