Imports System.Text

''' <summary>
''' Represents a signature comprised of a sequence of bytes at an unknown offset.
''' </summary>
Public Class ByteSequenceSignature
    Inherits Signature

    Private ReadOnly _signature As Byte()

    ''' <summary>
    ''' Initializes a new instance of the ByteSequenceSignature class.
    ''' </summary>
    ''' <param name="signature">The signature bytes.</param>
    Public Sub New(signature As Byte())
        If signature Is Nothing Then Throw New ArgumentNullException("signature")
        _signature = signature
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the ByteSequenceSignature class using the specified string.
    ''' </summary>
    ''' <param name="signature">The signature, as ASCII characters.</param>
    Public Sub New(signature As [String])
        Me.New(GetBytes(signature))
    End Sub

    Friend Overrides Function IsMatch(data As Byte()) As [Boolean]
        If data Is Nothing Then Throw New ArgumentNullException("data")
        If data.Length < _signature.Length Then Return False

        For index As Integer = 0 To data.Length - _signature.Length
            If DoesSequenceMatch(index, data, _signature) Then Return True
        Next

        Return False
    End Function

    Private Shared Function GetBytes(value As [String]) As Byte()
        Return Encoding.ASCII.GetBytes(value)
    End Function

    Private Shared Function DoesSequenceMatch(data_index As Integer, data As Byte(), sequence As Byte()) As [Boolean]
        For sequence_index As Integer = 0 To sequence.Length - 1
            If data(data_index + sequence_index) <> sequence(sequence_index) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
