Imports System.IO

Public NotInheritable Class Detector
    Private Sub New()
    End Sub
    Private Shared ReadOnly _signatures As New SignatureCollection()
    Private Shared _maxSearchRange As Integer

    Shared Sub New()
        MaximumSearchRange = 32 * 1024 * 1024
        InitializeSignatures()
    End Sub

    ''' <summary>
    ''' Gets or sets the maximum search range in bytes.
    ''' </summary>
    ''' <remarks>
    ''' Setting Detector.MaximumSearchRange is a performance related setting and does not affect its functional behavior.
    ''' </remarks>
    Public Shared Property MaximumSearchRange() As Integer
        Get
            Return _maxSearchRange
        End Get
        Set(value As Integer)
            If value <= 0 Then Throw New ArgumentOutOfRangeException("value")
            _maxSearchRange = value
        End Set
    End Property

    Public Shared ReadOnly Property Signatures() As SignatureCollection
        Get
            Return _signatures
        End Get
    End Property

    ''' <summary>
    ''' Determines if the data stream represents an installer of some sort.
    ''' </summary>
    ''' <param name="dataStream">The data stream.</param>
    ''' <returns>True if the data stream represents an installer of some sort, false otherwise.</returns>
    Public Shared Function IsInstaller(dataStream As Stream) As [Boolean]
        If dataStream Is Nothing Then Throw New ArgumentNullException("dataStream")
        If Not dataStream.CanRead Then Throw New ArgumentException("Must allow read.", "dataStream")
        If Not dataStream.CanSeek Then Throw New ArgumentException("Must allow seek.", "dataStream")

        dataStream.Seek(0, SeekOrigin.Begin)

        Dim searchRange As Integer = CInt(Math.Min(CLng(MaximumSearchRange), dataStream.Length))
        Dim data As Byte() = New Byte(searchRange - 1) {}
        dataStream.Read(data, 0, data.Length)
        Return _signatures.IsAnyMatch(data)
    End Function

    Private Shared Sub InitializeSignatures()
        ' I N S T A L L E R S
        _signatures.Add(New MagicNumberSignature(&H30, &H6F6E6E49)) 'Inno Setup installer ("Inno" at offset 0x30)
        _signatures.Add(New ByteSequenceSignature("<InstallShield")) 'InstallShield
        _signatures.Add(New ByteSequenceSignature(New Byte() {&HEF, &HBE, &HAD, &HDE, &H4E, &H75, &H6C, &H6C, &H73, &H6F, &H66, &H74, &H49, &H6E, &H73, &H74})) 'Nullsoft Scriptable Install System (NSIS)
        _signatures.Add(New ByteSequenceSignature("Full details at http://zpaq.com.")) 'ZPAQ packer
        _signatures.Add(New ByteSequenceSignature("7z")) '7-Zip archive
        ' O T H E R S in I N S T A L L E R S
        _signatures.Add(New ByteSequenceSignature(New Byte() {73, 83, 99, &H28})) 'InstallShield cab archive
        _signatures.Add(New ByteSequenceSignature(New Byte() {&HD0, &HCF, &H11, &HE0, &HA1, &HB1, &H1A, &HE1})) 'Microsoft Compound File (used by MSI packages)
    End Sub
End Class
