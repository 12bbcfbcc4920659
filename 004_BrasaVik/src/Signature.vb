''' <summary>
''' Represents a generic type that defines a file.
''' </summary>
Public MustInherit Class Signature
    ''' <summary>
    ''' When overriden in a derived class, determines whether or not the data matches the instance's signature.
    ''' </summary>
    ''' <param name="data">The data.</param>
    ''' <returns>True if the data matches the instance's signature, false otherwise.</returns>
    Friend MustOverride Function IsMatch(data As Byte()) As [Boolean]
End Class
