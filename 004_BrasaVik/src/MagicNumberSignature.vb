''' <summary>
''' Represents a signature that reads four bytes as a 32-bit signed integer at a constant offset.
''' </summary>
Public Class MagicNumberSignature
    Inherits Signature

    Private ReadOnly _offset As Integer

    Private ReadOnly _magicNumber As Integer

    ''' <summary>
    ''' Initializes a new instance of the MagicNumberSignature class with a constant offset and magic number.
    ''' </summary>
    ''' <param name="offset">The offset, must be non-negative.</param>
    ''' <param name="magicNumber">The magic number.</param>
    Public Sub New(offset As Integer, magicNumber As Integer)
        If offset < 0 Then Throw New ArgumentOutOfRangeException("offset")
        _offset = offset
        _magicNumber = magicNumber
    End Sub

    Friend Overrides Function IsMatch(data As Byte()) As [Boolean]
        If data Is Nothing Then Throw New ArgumentNullException("data")
        If data.Length - 4 < _offset Then Return False

        Dim convertedValue As Integer = BitConverter.ToInt32(data, _offset)
        Return convertedValue = _magicNumber
    End Function
End Class
