''' <summary>
''' Plain data classes for malware-scan results: ScanEngine holds one engine's verdict and signature
''' date, ScanResult holds a submission's response and can render it as tagged text, and Report
''' gathers per-engine entries in Scans alongside hashes and positive counts. ScanEngine's two date
''' properties share one stored Date field.
''' </summary>
Public Class ScanEngine
    Public Property Name As String
    Public Property Detected As Boolean
    Public Property Version As String
    Public Property Result As String
    Private _updateDate As Date
    Public Property UpdateString As String
        Get
            ' Reads back the stored Date in the current culture's default format, not the yyyyMMdd
            ' form the setter accepts.
            Return _updateDate.ToString
        End Get
        Set(value As String)
            Dim tmpDate As Date
            ' Accepts only exact yyyyMMdd text, with surrounding whitespace allowed; if parsing
            ' fails, the earlier date is kept.
            If Date.TryParseExact(value, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AllowWhiteSpaces, tmpDate) Then
                UpdateDate = tmpDate
            End If
        End Set
    End Property
    Public Property UpdateDate As Date
        Get
            Return _updateDate
        End Get
        Set(value As Date)
            _updateDate = value
        End Set
    End Property
End Class

Public Class ScanResult
    Public Property ResponseCode As Integer
    Public Property VerboseMsg As String
    Public Property Resource As String
    Public Property ScanId As String
    Public Property Permalink As String
    Public Property Sha256 As String

    Public Function AsString() As String
        ' ResponseCode and VerboseMsg are always written; the remaining tags appear only when
        ' non-empty, in the order ScanId, Sha256, Resource, Permalink.
        Dim strResult As String = "<ResponseCode>" & CStr(ResponseCode) & "</ResponseCode>"

        strResult += "<VerboseMsg>" & VerboseMsg & "</VerboseMsg>"
        If Not String.IsNullOrEmpty(ScanId) Then
            strResult += "<ScanId>" & ScanId & "</ScanId>"
        End If
        If Not String.IsNullOrEmpty(Sha256) Then
            strResult += "<Sha256>" & Sha256 & "</Sha256>"
        End If
        If Not String.IsNullOrEmpty(Resource) Then
            strResult += "<Resource>" & Resource & "</Resource>"
        End If
        If Not String.IsNullOrEmpty(Permalink) Then
            strResult += "<Permalink>" & Permalink & "</Permalink>"
        End If

        Return strResult
    End Function
End Class

Public Class Report
    ''' <summary>
    ''' Starts as an empty list, so entries can be added without creating it first.
    ''' </summary>
    Public Property Scans As New List(Of ScanEngine)
    Public Property ScanId As String
    Public Property Md5 As String
    Public Property Sha1 As String
    Public Property Sha256 As String
    Public Property Resource As String
    Public Property ScanDate As String
    Public Property Permalink As String
    Public Property VerboseMsg As String
    Public Property ResponseCode As Integer
    Public Property Total As Integer
    Public Property Positives As Integer

    Public Function AreTherePositivesWithoutScanFailed() As Boolean
        ' Any response code other than 1 yields False whatever Positives holds.
        Return ResponseCode = 1 AndAlso Positives > 0
    End Function
End Class
