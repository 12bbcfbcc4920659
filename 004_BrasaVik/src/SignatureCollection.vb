Imports System.Collections.Generic
Imports System.Linq

''' <summary>
''' Represents a list of signatures.
''' </summary>
Public NotInheritable Class SignatureCollection

    Private ReadOnly _list As New List(Of Signature)()

    ''' <summary>
    ''' Adds a signature to the back of the collection.
    ''' </summary>
    ''' <param name="signature">The signature.</param>
    Public Sub Add(signature As Signature)
        _list.Add(signature)
    End Sub

    ''' <summary>
    ''' Determines whether or not any signature within the collection matches the input data.
    ''' </summary>
    ''' <param name="data">The data.</param>
    ''' <returns>True if any signature within the collection matches the input data, false otherwise.</returns>
    Public Function IsAnyMatch(data As Byte()) As [Boolean]
        Return _list.Any(Function(signature) signature.IsMatch(data))
    End Function
End Class
