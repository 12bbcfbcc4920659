' Submits files to the VirusTotal v2 API and fetches their scan reports, keeping the parsed result
' of the latest call of each kind for callers to read back. ScanFile uploads a file as multipart
' form data and fills lastScanResult. GetReport posts an API key and a hash, then builds
' lastReport engine by engine. While it parses, each engine goes through the false-positive and ML
' rule checks, and the ML detection ratio is worked out at the end. The flag and the three engine
' lists are instance state that GetReport only ever adds to, and both calls log failures and
' return False instead of throwing. Option Compare Text makes every = string comparison here
' case-insensitive, JSON keys and engine names included.
Option Compare Text

Imports System.Management
Imports System.IO
Imports System.Net
Imports System.Windows.Forms
Imports System.Text
Imports System.Web.Script.Serialization

Public Class VirusTotalScanner
    Implements IDisposable

    ''' <summary>
    ''' Replaced with a new Report only when GetReport receives a non-null JSON object; otherwise
    ''' the previous report stays readable through GetLastReport.
    ''' </summary>
    Private lastReport As Report
    ''' <summary>
    ''' Replaced only after ScanFile has a response to parse; a failure before that leaves the
    ''' previous result in place.
    ''' </summary>
    Private lastScanResult As ScanResult
    ''' <summary>
    ''' Starts True and is only cleared by checkFalsePositves, so once a detecting engine from its
    ''' first name group is seen it stays False on this instance unless a caller sets it back.
    ''' </summary>
    Private _falsePositiveOption As Boolean = True
    ''' <summary>
    ''' Collects detecting engines from the second name group in checkFalsePositves, across every
    ''' GetReport call on this instance.
    ''' </summary>
    Private _falsePositivesList As New List(Of ScanEngine)
    ''' <summary>
    ''' Subset of mlAiTotalEngineList whose Detected was True when ruleMLengines saw them.
    ''' </summary>
    Private _mlAiPositivesList As New List(Of ScanEngine)
    Private _mlAiTotalEngineList As New List(Of ScanEngine)
    ''' <summary>
    ''' Initialised from a string literal that Visual Basic converts to Double; calculateMLaiRatio
    ''' overwrites it only when more than two matching engines have been counted.
    ''' </summary>
    Private _mlAiDetectionRatio As Double = "0.95"
    ''' <summary>
    ''' Each entry is compared with an engine Name using String.Equals, which is exact and
    ''' case-sensitive; engines matching no entry stay out of both ML lists.
    ''' </summary>
    Private _mlAiEngines() As String = {"0.43",
        "0.27",
        "0.22",
        "0.09",
        "0.2",
        "0.15",
        "0.18",
        "0.08"}
    Private disposedValue As Boolean = False

    Public Function GetLastReport() As Report
        Return lastReport
    End Function

    Public Function GetLastScanResult() As ScanResult
        Return lastScanResult
    End Function

    Public Property falsePositive() As Boolean
        Get
            Return _falsePositiveOption
        End Get
        Set(value As Boolean)
            _falsePositiveOption = value
        End Set
    End Property

    Public Property falsePositivesList() As List(Of ScanEngine)
        Get
            Return _falsePositivesList
        End Get
        Set(value As List(Of ScanEngine))
            _falsePositivesList = value
        End Set
    End Property

    Public Property mlAiPositivesList() As List(Of ScanEngine)
        Get
            Return _mlAiPositivesList
        End Get
        Set(value As List(Of ScanEngine))
            _mlAiPositivesList = value
        End Set
    End Property

    Public Property mlAiTotalEngineList() As List(Of ScanEngine)
        Get
            Return _mlAiTotalEngineList
        End Get
        Set(value As List(Of ScanEngine))
            _mlAiTotalEngineList = value
        End Set
    End Property

    Public Property mlAiDetectionRatio() As Double
        Get
            Return _mlAiDetectionRatio
        End Get
        Set(value As Double)
            _mlAiDetectionRatio = value
        End Set
    End Property

    Public Function ScanFile(apiKey As String, filePath As String) As Boolean
        Try

            ' This is a process-wide ServicePointManager setting, so it also affects every later
            ' HttpWebRequest in the application, not only these calls.
            ServicePointManager.Expect100Continue = False

            Dim request As HttpWebRequest = WebRequest.Create(My.Settings.VirusTotalUrl & "/vtapi/v2/file/scan")
            ' Built from the current tick count so each request gets its own delimiter; the
            ' closing delimiter written after the file must reuse exactly this value.
            Dim boundary = "----------" + DateTime.Now.Ticks.ToString() + "x"
            request.ContentType = "multipart/form-data; boundary=" + boundary
            request.UserAgent = "Virus Total"
            request.Method = "POST"

            Dim requestContent As New StringBuilder()
            Dim fname = Path.GetFileName(filePath)
            ' Loads the whole file into memory, so the upload size is bounded by available memory.
            Dim fileContent = File.ReadAllBytes(filePath)

            requestContent.AppendLine("--" + boundary)
            requestContent.AppendLine("Content-Disposition: form-data; name=""apikey""")
            requestContent.AppendLine("")
            requestContent.AppendLine(apiKey)
            requestContent.AppendLine("--" + boundary)
            requestContent.AppendLine("Content-Disposition: form-data; name=""file""; filename=""" + fname + """")
            requestContent.AppendLine("Content-Type: application/octet-stream")
            requestContent.AppendLine("")
            ' Opening the request stream starts the connection; all header text is already built
            ' so it can be written in one block.
            Dim requestStream As Stream = request.GetRequestStream()

            ' ASCII encoding turns any non-ASCII character in the file name or API key into a
            ' question mark.
            Dim textEncoding As New ASCIIEncoding
            Dim requestContentArray() As Byte = textEncoding.GetBytes(requestContent.ToString())
            ' Leading newline ends the binary file part, and the trailing -- marks the boundary as
            ' the final one.
            Dim newLine() As Byte = textEncoding.GetBytes(vbNewLine + "--" + boundary + "--")

            ' Write order matters: part headers, raw file bytes, then the closing boundary; any
            ' other order breaks the multipart body.
            requestStream.Write(requestContentArray, 0, requestContentArray.Length)
            requestStream.Write(fileContent, 0, fileContent.Length)
            requestStream.Write(newLine, 0, newLine.Length)
            requestStream.Close()

            Dim response As HttpWebResponse = request.GetResponse()
            Dim responseStream As Stream = response.GetResponseStream()

            Dim responseContent = New StreamReader(responseStream).ReadToEnd()

            Dim serialized = New JavaScriptSerializer()
            Dim deserialized = serialized.DeserializeObject(responseContent)
            lastScanResult = New ScanResult

            ' Keys outside the listed six are ignored; each value is assigned with an implicit
            ' conversion, so a value of an incompatible type throws into the Catch below.
            For Each result As KeyValuePair(Of String, Object) In deserialized
                Dim _key = result.Key
                If _key = "scan_id" Then
                    lastScanResult.ScanId = result.Value
                ElseIf _key = "sha256" Then
                    lastScanResult.Sha256 = result.Value
                ElseIf _key = "resource" Then
                    lastScanResult.Resource = result.Value
                ElseIf _key = "response_code" Then
                    lastScanResult.ResponseCode = result.Value
                ElseIf _key = "permalink" Then
                    lastScanResult.Permalink = result.Value
                ElseIf _key = "verbose_msg" Then
                    lastScanResult.VerboseMsg = result.Value
                End If
            Next

            responseStream.Close()

            Return True

        Catch ex As Exception
            ' Any failure, network or parsing, is logged with its stack trace and the method falls
            ' through to return False.
            DeveloperLog.LogError("VirusTotal Scan File Error: " + ex.Message + vbNewLine + ex.StackTrace)
        End Try

        Return False
    End Function

    Public Function GetReport(apiKey As String, hash As String) As Boolean
        Try
            ServicePointManager.Expect100Continue = False

            Dim request As HttpWebRequest = WebRequest.Create(My.Settings.VirusTotalUrl & "/vtapi/v2/file/report")
            request.ContentType = "application/x-www-form-urlencoded"
            request.UserAgent = "Virus Total"
            request.Method = "POST"

            ' Values are concatenated without URL encoding, so the key and hash must contain no &
            ' or = characters to keep the fields apart.
            Dim requestContent As String = "apikey=" + apiKey + "&resource=" + hash
            Dim requestStream As Stream = request.GetRequestStream()
            Dim textEncoding As New ASCIIEncoding
            Dim requestContentArray() As Byte = textEncoding.GetBytes(requestContent)
            requestStream.Write(requestContentArray, 0, requestContentArray.Length)
            requestStream.Close()

            Dim response As HttpWebResponse = request.GetResponse()
            Dim responseStream As Stream = response.GetResponseStream()
            Dim responseContent = New StreamReader(responseStream).ReadToEnd()
            Dim serialized = New JavaScriptSerializer()
            Dim deserialized = serialized.DeserializeObject(responseContent)

            ' A null deserialisation skips parsing entirely but still reaches the True return with
            ' lastReport unchanged.
            If Not deserialized Is Nothing Then
                lastReport = New Report

                For Each result As KeyValuePair(Of String, Object) In deserialized
                    Dim _key = result.Key
                    If _key = "scans" Then
                        ' Each entry maps an engine name to a dictionary of that engine's
                        ' properties; the engine is added to Scans only after all its properties
                        ' are read.
                        For Each scan As KeyValuePair(Of String, Object) In result.Value
                            Dim eng As New ScanEngine
                            eng.Name = scan.Key
                            For Each sc As KeyValuePair(Of String, Object) In scan.Value
                                Dim _subKey = sc.Key
                                If _subKey = "detected" Then
                                    ' Runs as soon as detected is read, so Detected is already set
                                    ' when ruleMLengines decides positive membership.
                                    eng.Detected = sc.Value
                                    'aggiungo i positivi in lista
                                    ruleMLengines(eng)
                                ElseIf _subKey = "version" Then
                                    eng.Version = sc.Value
                                ElseIf _subKey = "result" Then
                                    eng.Result = sc.Value
                                    ' Detected is only set by the detected key, so the
                                    ' false-positive check runs only when that key came before
                                    ' result in the engine's entry.
                                    If eng.Detected Then checkFalsePositves(eng)
                                ElseIf _subKey = "update" Then
                                    If Not String.IsNullOrEmpty(sc.Value) Then
                                        ' A value not in yyyyMMdd form throws, aborting the whole
                                        ' report with lastReport only partly filled and returning
                                        ' False.
                                        eng.UpdateDate = DateTime.ParseExact(sc.Value, "yyyyMMdd", Nothing)
                                    End If
                                End If
                            Next
                            lastReport.Scans.Add(eng)
                        Next
                    ElseIf _key = "scan_id" Then
                        lastReport.ScanId = result.Value
                    ElseIf _key = "md5" Then
                        lastReport.Md5 = result.Value
                    ElseIf _key = "sha1" Then
                        lastReport.Sha1 = result.Value
                    ElseIf _key = "sha256" Then
                        lastReport.Sha256 = result.Value
                    ElseIf _key = "resource" Then
                        lastReport.Resource = result.Value
                    ElseIf _key = "response_code" Then
                        lastReport.ResponseCode = result.Value
                    ElseIf _key = "scan_date" Then
                        lastReport.ScanDate = result.Value
                    ElseIf _key = "permalink" Then
                        lastReport.Permalink = result.Value
                    ElseIf _key = "verbose_msg" Then
                        lastReport.VerboseMsg = result.Value
                    ElseIf _key = "total" Then
                        lastReport.Total = result.Value
                    ElseIf _key = "positives" Then
                        lastReport.Positives = result.Value
                    End If
                Next
            End If

            ' The ratio is computed even when the body was null; its return value is discarded and
            ' callers read mlAiDetectionRatio instead.
            responseStream.Close()

            'calcolo la detection mlai
            calculateMLaiRatio()

            Return True
        Catch ex As Exception
            ' An HTTP 400 reply reaches here as a WebException whose message contains (400); those
            ' return False without logging.
            If Not ex.Message.Contains("(400)") Then DeveloperLog.LogError("VirusTotal Get Report Error: " + ex.Message + vbNewLine + ex.StackTrace)
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Names in both groups, such as Fortinet or ESET-NOD32, only take the first branch: a
    ''' detecting Fortinet clears the flag and is not added to the list. The Boolean returned is the
    ''' flag's value after the check.
    ''' </summary>
    Private Function checkFalsePositves(ByVal e As ScanEngine) As Boolean
        Dim _name As String = e.Name
        If _name = "Symantec" OrElse
            _name = "BitDefender" OrElse
            _name = "APEX" OrElse
            _name = "Cyren" OrElse
            _name = "F-Prot" OrElse
            _name = "MicroWorld-eScan" OrElse
            _name = "Vir.IT eXplorer" OrElse
            _name = "Ad-Aware" OrElse
            _name = "Emsisoft" OrElse
            _name = "CAT-QuickHeal" OrElse
            _name = "VirIT" OrElse
            _name = "Arcabit" OrElse
            _name = "Antiy-AVL" OrElse
            _name = "TrendMicro-HouseCall" OrElse
            _name = "NANO-Antivirus" OrElse
            _name = "TrendMicro" OrElse
            _name = "eScan" OrElse
            _name = "DrWeb" OrElse
            _name = "ESET-NOD32" OrElse
            _name = "Fortinet" OrElse
            _name = "Kaspersky" OrElse
            _name = "ClamAV" OrElse
            _name = "Sophos" OrElse
            _name = "VBA32" OrElse
            _name = "SUPERAntiSpyware" OrElse
            _name = "GData" OrElse
            _name = "Symantec" OrElse
            _name = "BitDefender" OrElse
            _name = "Kaspersky" OrElse
            _name = "Sophos" Then
            falsePositive = False
        Else
            If _name = "McAfee" OrElse
                _name = "VIPRE" OrElse
                _name = "Kingsoft" OrElse
                _name = "Rising" OrElse
                _name = "Fortinet" OrElse
                _name = "Malwarebytes" OrElse
                _name = "BitDefenderTheta" OrElse
                _name = "Panda" OrElse
                _name = "K7GW" OrElse
                _name = "K7AntiVirus" OrElse
                _name = "Baidu" OrElse
                _name = "AVG" OrElse
                _name = "Avast" OrElse
                _name = "Jiangmin" OrElse
                _name = "ESET-NOD32" OrElse
                _name = "Microsoft" OrElse
                _name = "Malwarebytes" OrElse
                _name = "McAfee-GW-Edition" OrElse
                _name = "TheHacker" OrElse
                _name = "Bkav" OrElse
                _name = "CMC" OrElse
                _name = "Qihoo-360" OrElse
                _name = "Zillya" OrElse
                _name = "VIPRE" OrElse
                _name = "AVG" OrElse
                _name = "Avast" OrElse
                _name = "Avira" OrElse
                _name = "Microsoft" OrElse
                _name = "Panda" OrElse
                _name = "AegisLab" OrElse
                _name = "Invincea" OrElse
                _name = "SecureAge" Then
                falsePositivesList.Add(e)
            End If
        End If

        If falsePositive Then
            Return True
        End If

        Return False
    End Function

    Private Sub ruleMLengines(ByVal e As ScanEngine)
        For Each en As String In _mlAiEngines
            ' Unlike = elsewhere in this class, Equals is not affected by Option Compare Text, so
            ' a name differing only in letter case does not match.
            If e.Name.Equals(en) Then
                mlAiTotalEngineList.Add(e)

                If e.Detected Then
                    mlAiPositivesList.Add(e)
                End If
            End If
        Next
    End Sub

    Private Function calculateMLaiRatio() As Double
        ' With 4 matching engines of which 3 detected, the ratio becomes 3 / 4 = 0.75; at 2 or
        ' fewer engines nothing is computed.
        If mlAiTotalEngineList.Count > 2 Then
            mlAiDetectionRatio = mlAiPositivesList.Count / mlAiTotalEngineList.Count
            Return mlAiDetectionRatio
        Else
            ' The string converts to 0.0, and mlAiDetectionRatio keeps its earlier value.
            Return "0.0"
        End If
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Only records that disposal happened; the class holds nothing else to release, and a
        ' second call does nothing.
        If Not Me.disposedValue Then
            Me.disposedValue = True
        End If
    End Sub

End Class
