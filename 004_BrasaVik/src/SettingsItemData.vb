''' <summary>
''' Base for typed setting descriptors: subclasses pass their value type to the constructor and
''' supply a default, and ValidateType throws ArgumentException unless given exactly that type, so
''' subtypes are rejected.
''' </summary>
Public MustInherit Class SettingsItemData

    Private ReadOnly _type As Type

    Protected Sub New(type As Type)
        _type = type
    End Sub

    Public MustOverride ReadOnly Property DefaultValue As Object

    Public Sub ValidateType(type As Type)
        If _type IsNot type _
        Then Throw New ArgumentException($"Application Setting's type mismatch. The configured type is '{_type}' while the code instructs to use an instance of type '{type}'. Verify if the correct key name is being used and also if the code is using the correct .Of(Of Type)() method")
    End Sub

End Class
