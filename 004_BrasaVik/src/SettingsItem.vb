''' <summary>
''' Type of a value kept in the settings storage
''' </summary>
Public Enum SettingsValueType As Integer
    StringValue
    BooleanValue
    DateValue
    IntegerValue
    DoubleValue
End Enum

''' <summary>
''' One record of the settings storage: its type and its value as text
''' </summary>
Public Class SettingsItem
    Public Property Type As SettingsValueType
    Public Property Value As String
End Class
