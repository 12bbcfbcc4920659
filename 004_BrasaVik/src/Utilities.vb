Imports log4net
Imports System.IO
Imports System.Net
Imports System.Security.Cryptography
Imports System.Text
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports System.Web.Script.Serialization
Imports System.Runtime.InteropServices
Imports System.Security.Permissions


Public Class Utilities

    Public Result As Boolean = False
    Public Message As String = ""
    Public ReasonForFailure As String = ""

#Region "WIN32 Structures & P/Invokes"
    ''' <summary>
    ''' Win32 API P/Invokes; Do NOT change!
    ''' </summary>
    ''' <remarks></remarks>
    <ComVisible(True)>
    Friend Class Win32

        <DllImport("kernel32.dll", EntryPoint:="SetProcessWorkingSetSize", SetLastError:=True, CharSet:=CharSet.Ansi, ExactSpelling:=True)>
        Public Shared Function SetProcessWorkingSetSize(process As IntPtr, minimumWorkingSetSize As IntPtr, maximumWorkingSetSize As IntPtr) As Integer
        End Function

        ''' <summary>
        ''' returns a pointer to the handle of the foreground window (the window with which the user is currently working).
        ''' </summary>
        ''' <returns>Returns a pointer to the foreground window.</returns>
        ''' <remarks></remarks>
        <DllImport("user32.dll",
            CharSet:=CharSet.Auto, SetLastError:=True)>
        Public Shared Function GetForegroundWindow() As IntPtr
        End Function

        ''' <summary>
        ''' returns the thread identifier of the creator of the window.
        ''' </summary>
        ''' <param name="hWnd">Handle to the window.</param>
        ''' <param name="lpdwProcessId">Pointer to a variable that receives the process identifier. If this parameter is not <c>NULL</c>, 
        ''' <see cref="GetWindowThreadProcessId"/> copies the identifier of the process to the variable; otherwise, it does not.</param>
        ''' <returns>Returns the identifier of the thread that created the window.</returns>
        ''' <remarks></remarks>
        <DllImport("user32.dll",
            CharSet:=CharSet.Auto, SetLastError:=True)>
        Public Shared Function GetWindowThreadProcessId(ByVal hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
        End Function

        <DllImport("User32.dll")>
        Friend Shared Function GetLastInputInfo(ByRef lii As LASTINPUTINFO) As Boolean
        End Function

    End Class
#End Region

#Region "WIN32 API Definitions"
    ''' <summary>
    ''' http://pinvoke.net/default.aspx/Structures/LASTINPUTINFO.html
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure LASTINPUTINFO
        Public cbSize As UInteger

        Public dwTime As UInteger
    End Structure
#End Region

    ''' <summary>
    ''' Clears memory
    ''' </summary>
    ''' <remarks></remarks>
    <EnvironmentPermission(SecurityAction.Demand, Unrestricted:=True)>
    Public Shared Sub FlushMemory()

        Try
            GC.Collect()
            GC.WaitForPendingFinalizers()

            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                Win32.SetProcessWorkingSetSize(Process.GetCurrentProcess.Handle, -1, -1)

                Dim myProcesses() As Process
                Dim myProcess As Process
                myProcesses = Process.GetProcessesByName(String.Empty)

                For Each myProcess In myProcesses
                    Win32.SetProcessWorkingSetSize(myProcess.Handle, -1, -1)
                Next
            End If
        Catch ex As Exception
            DeveloperLog.LogError("Utilities.cs :: FlushMemory() :: Exception in Flushing Memory.. Exception [ " & ex.Message & " ]  Stack Trace [ " & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Checks whether a install-able browser is already running.
    ''' </summary>
    ''' <param name="pList">List of all running process.</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    <EnvironmentPermission(SecurityAction.Demand, Unrestricted:=True)>
    Public Shared Function BrowserProcessIsRunning(ByRef pList As Process()) As Boolean

        For Each proc As Process In pList
            Select Case proc.ProcessName.ToLower
                Case BROWSER_MOZILLA
                    Return True
                Case BROWSER_IEXPLORE
                    Return True
                Case BROWSER_CHROME
                    Return True
                Case BROWSER_BRAVE
                    Return True
                Case BROWSER_VIVALDI
                    Return True
                Case BROWSER_KONQUEROR
                    Return True
                Case BROWSER_SLEIPNIR
                    Return True
                Case BROWSER_DOLPHIN
                    Return True
                Case BROWSER_KMELEON
                    Return True
                Case BROWSER_AVANT
                    Return True
                Case BROWSER_BUTTERFLY
                    Return True
                Case BROWSER_FIREWEBGAMES
                    Return True
                Case BROWSER_FLOCK
                    Return True
                Case BROWSER_METIS
                    Return True
                Case BROWSER_NETSCAPENAVIGATOR
                    Return True
                Case BROWSER_ORBITALACCESS
                    Return True
                Case BROWSER_OPERA
                    Return True
                Case BROWSER_RUSHBROWSER
                    Return True
                Case BROWSER_STREAMBROWSER
                    Return True
                Case BROWSER_UPTIV
                    Return True
                Case BROWSER_UC
                    Return True
                Case BROWSER_WEBKIT
                    Return True
                Case BROWSER_TORCH
                    Return True
                Case BROWSER_MAXTHON
                    Return True
                Case BROWSER_MANDOLIN
                    Return True
                Case BROWSER_LUNASCAPE
                    Return True
                Case BROWSER_PALEMOON
                    Return True
                Case BROWSER_EXPLORERPRIME
                    Return True
                Case BROWSER_EDGE
                    Return True
                Case BROWSER_CHROMIUM
                    Return True
                Case BROWSER_SEAMONKEY
                    Return True
                Case BROWSER_WATERFOX
                    Return True
                Case BROWSER_YANDEX
                    Return True
                Case BROWSER_COMODODRAGON
                    Return True
            End Select
        Next

        Return False

    End Function

    ''' <summary>
    ''' Retrieves name of the process that owns the foreground window.
    ''' </summary>
    ''' <returns>Returns <c>String</c> that holds the name of the process that owns the foreground window.</returns>
    ''' <remarks></remarks>
    <EnvironmentPermission(SecurityAction.Demand, Unrestricted:=True)>
    Public Shared Function GetForegroundProcessName() As String

        Dim processName As String

        Try

            Dim ProcName As Process

            ' Get the foreground window and store it in a pointer
            Dim hWnd As IntPtr = Win32.GetForegroundWindow()

            ' Create an integer to hold the process id
            Dim pid As Integer

            ' Pass the pointer and the address of the pid
            Win32.GetWindowThreadProcessId(hWnd, pid)

            ProcName = Process.GetProcessById(pid)
            processName = ProcName.ProcessName
        Catch ex As Exception
            processName = String.Empty
        End Try

        Return processName

    End Function

    ''' <summary>
    ''' Checks if Virus Total is alive
    ''' </summary>
    ''' <returns>Returns <c>Boolean</c> Denoting Virus Total is alive or not.</returns>
    ''' <remarks></remarks>
    Public Shared Function IsVirusTotalAlive() As Boolean

        Dim flag As Boolean

        Try

            Using client = New WebClient()

                Using stream = client.OpenRead(VIRUS_TOTAL_HOME)
                    Return True
                End Using

            End Using

        Catch

            flag = False

        End Try

        Return flag

    End Function

    ''' <summary>
    ''' Checks for Internet connection.
    ''' </summary>
    ''' <returns>Returns <c>Boolean</c> denoting Internet connection.</returns>
    ''' <remarks></remarks>
    Public Shared Function CheckForInternetConnection() As Boolean
        Dim flag As Boolean

        Try

            Using client = New WebClient()

                Using stream = client.OpenRead(HTTP_GOOGLE)
                    Return True
                End Using

            End Using

        Catch

            flag = False

        End Try

        Return flag

    End Function

    ''' <summary>
    ''' Converts short path to long path
    ''' </summary>
    ''' <param name="sShortName">Short name</param>
    ''' <returns>Long name</returns>
    ''' <remarks></remarks>
    <EnvironmentPermission(SecurityAction.Demand, Unrestricted:=True)>
    Public Shared Function GetLongFilename(ByVal sShortName As String) As String

        Dim lIndexOfBackslash As Integer, sFoundPart As String
        Dim sFinalName As String = Nothing

        ' Make sure the end of the path ends with a backslash,
        ' so we'll be sure to get the final name.
        sShortName &= "\"

        ' Find first backslash
        lIndexOfBackslash = InStr(4, sShortName, "\")

        Do Until lIndexOfBackslash = 0
            sFoundPart = Dir(Left(sShortName, lIndexOfBackslash - 1),
                             FileAttribute.System Or _
                             FileAttribute.Hidden Or _
                             FileAttribute.Directory)

            If sFoundPart = "" Then
                Return ""       ' Abort - can't find something!
            Else
                sFinalName = sFinalName & "\" & sFoundPart
                lIndexOfBackslash = InStr(lIndexOfBackslash + 1, sShortName, "\")
            End If
        Loop

        GetLongFilename = Left(sShortName, 2) & sFinalName

    End Function

    ''' <summary>
    ''' Gets SHA 256 identifier for a file.
    ''' </summary>
    ''' <param name="processPath">Path to the file for which the SHA256 has to be generated.</param>
    ''' <returns>Returns SHA256 for the file. Empty string if the file does not exist or process path is invalid.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetSHA256(processPath As String) As String
        Try
            If FilePathHasInvalidChars(processPath) = False Then
                If IO.File.Exists(processPath) Then
                    Dim bytes = IO.File.ReadAllBytes(processPath)
                    Using sha = SHA256.Create()
                        Dim hash = sha.ComputeHash(bytes)
                        Dim hashString As New StringBuilder(hash.Length)

                        For Each b As Byte In hash
                            hashString.AppendFormat("{0:x2}", b)
                        Next

                        Dim processHash = hashString.ToString
                        If processHash = vbNullString Then processHash = String.Empty
                        Return processHash

                    End Using
                Else
                    Return String.Empty
                End If

            Else
                Return String.Empty
            End If

        Catch ex As Exception
            DeveloperLog.LogError("Utilities.cs :: GetSHA256() :: Exception in fetching SHA 256. Exception [ " & ex.Message & " ]  Stack Trace [ " & ex.StackTrace)
        End Try

        Return String.Empty

    End Function

    ''' <summary>
    ''' Checks whether a path contains invalid characters.
    ''' </summary>
    ''' <param name="path">Path to check.</param>
    ''' <returns><c>True</c> if the path contains invalid characters.</returns>
    ''' <remarks></remarks>
    Public Shared Function FilePathHasInvalidChars(path As String) As Boolean
        Return (Not String.IsNullOrEmpty(path) AndAlso path.IndexOfAny(System.IO.Path.GetInvalidPathChars) >= 0)
    End Function

    ''' <summary>
    ''' Gets the thumbprint of the digital signature on a file.
    ''' </summary>
    ''' <param name="processPath">Absolute path of the file whose digital signature has to be retrieved.</param>
    ''' <returns>Returns <c>String</c>.  <c>NULL</c> in case of no digital certificate on the file.</returns>
    ''' <remarks></remarks>
    Public Shared Function VerifyDigitalSignature(processPath As String) As String

        Dim Signature As X509Certificate
        Dim DigitalCertificate As X509Certificate2
        Dim temp As String

        Try

            If FilePathHasInvalidChars(processPath) = False Then


                If processPath.StartsWith(UNCPATHPREFIX) Then
                    processPath = processPath.Replace(UNCPATHPREFIX, "")
                End If
                If processPath.StartsWith(UNCPATHPREFIXLONG) Then
                    processPath = processPath.Replace(UNCPATHPREFIXLONG, "")
                End If

                Signature = X509Certificate.CreateFromSignedFile(processPath)
                DigitalCertificate = New X509Certificate2(Signature)
                temp = DigitalCertificate.Thumbprint
                DigitalCertificate = Nothing
                Return temp

            End If

        Catch ex As Exception
            Return Nothing
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Gets the Subject of the digital signature on a file.
    ''' </summary>
    ''' <param name="processPath">Absolute path of the file whose subject of digital signature has to be retrieved.</param>
    ''' <returns>Returns <c>String</c>.  <c>NULL</c> in case of no digital certificate on the file.</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDigitalSignatureSubjectName(processPath As String) As String

        Dim Signature As X509Certificate
        Dim DigitalCertificate As X509Certificate2
        Dim temp As String

        Try

            If Not FilePathHasInvalidChars(processPath) Then

                If processPath.StartsWith(UNCPATHPREFIX) Then processPath = processPath.Replace(UNCPATHPREFIX, "")
                If processPath.StartsWith(UNCPATHPREFIXLONG) Then processPath = processPath.Replace(UNCPATHPREFIXLONG, "")

                Signature = X509Certificate.CreateFromSignedFile(processPath)
                DigitalCertificate = New X509Certificate2(Signature)
                temp = DigitalCertificate.SubjectName.Name.Split(","c)(0).Replace("CN=", "").Replace("""", "")
                DigitalCertificate = Nothing
                Return temp
            End If

        Catch ex As Exception
            DeveloperLog.LogError("Utilities.cs :: GetDigitalSignatureSubjectName() :: Exception in GetDigitalSignatureSubjectName [ " & ex.Message & " ] Stack Trace [ " & ex.StackTrace)
            Return Nothing
        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Gets OS version
    ''' </summary>
    ''' <returns>Returns OS version</returns>
    ''' <remarks></remarks>
    Public Shared Function GetOSVersion() As String

        Dim p_OSVersion As OperatingSystem
        p_OSVersion = Environment.OSVersion
        Setting.GlobalOSVersion = p_OSVersion.Version.Major.ToString + "." + p_OSVersion.Version.Minor.ToString
        VSSettings.StringItem(SETTING_OS_VERSION) = Setting.GlobalOSVersion
        Return (Setting.GlobalOSVersion)

    End Function

    ''' <summary>
    ''' Gets idle time in seconds
    ''' </summary>
    ''' <returns>Returns idle time in seconds</returns>
    ''' <remarks></remarks>
    <EnvironmentPermission(SecurityAction.Demand, Unrestricted:=True)>
    Public Shared Function GetIdleSeconds() As Long

        Try
            'Create variable with type LASTINPUTINFO
            Dim l_LastInputInfo As New LASTINPUTINFO()

            l_LastInputInfo.cbSize = Convert.ToUInt32(Marshal.SizeOf(l_LastInputInfo))
            l_LastInputInfo.dwTime = 0

            If Win32.GetLastInputInfo(l_LastInputInfo) Then
                Dim tickCount As Long = Environment.TickCount And &HFFFFFFFFL
                Return (CLng(FormatNumber(((tickCount - l_LastInputInfo.dwTime) And &HFFFFFFFFL) / 1000, 0)))
            Else
                Return (0)
            End If
        Catch ex As Exception
            DeveloperLog.LogError("Utilities.cs :: GetIdleSeconds() : Exception [ " & ex.Message & " ]  Stack Trace [ " & ex.StackTrace)
            Return -1
        End Try

    End Function

#Region "String Comparison"
    ''' <summary>
    ''' Calculate the Levenshtein distance of two strings
    ''' <param name="s">The first string</param>
    ''' <param name="t">The second string</param>
    ''' Source: http://stackoverflow.com/questions/6944056/compare-string-similarity
    ''' </summary>
    ''' <returns>The Levenstein distance</returns>
    ''' <remarks></remarks>
    Public Shared Function Levenshtein_distance(ByVal s As String, ByVal t As String) As Integer
        'The distance between the two strings.
        'i.e the number of operations needed to transform 1 string into the other
        Dim d As Integer
        'amount of characters
        Dim n As Integer = s.Length
        Dim m As Integer = t.Length
        Dim cost As Integer
        Dim z As String
        Dim u As String

        If n = 0 Then
            'First string is empty
            Return m
        End If

        If m = 0 Then
            'Second string is empty
            Return n
        End If

        'make matrix to store distances
        Dim matrix = New Integer(n, m) {}

        'initialization of matrix with row Size n and column size m
        For i As Integer = 0 To n
            matrix(i, 0) = i
        Next

        For j As Integer = 1 To m
            matrix(0, j) = j
        Next

        'calculate cost and fill the matrix
        For i As Integer = 1 To n
            z = s.Substring(i - 1, 1)

            For j As Integer = 1 To m
                u = t.Substring(j - 1, 1)

                'We set the cost of replacement
                If z = u Then
                    cost = 0
                Else
                    cost = 1
                End If

                'Set the cheapest option of the previous cell min= deletion, insertion, substitution
                matrix(i, j) = Math.Min(Math.Min(matrix(i - 1, j) + 1, matrix(i, j - 1) + 1), matrix(i - 1, j - 1) + cost)

            Next j
        Next i

        Return matrix(n, m)

    End Function
#End Region

    ''' <summary>
    ''' Checks whether the user is registered
    ''' </summary>
    ''' <param name="Email">Email of user</param>
    ''' <param name="RegCode">Regcode of user</param>
    ''' <param name="RegExpires">Expire date of user</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function IsRegistered(ByVal Email As String, ByVal RegCode As String, ByVal RegExpires As Date) As Boolean

        Try
            Dim thingy As Boolean = False

            If Setting.Ukey = Nothing Then
                VSSettings.StringItem(SETTING_UKEY) = Environment.MachineName
                Setting.Ukey = VSSettings.StringItem(SETTING_UKEY)
            End If


            If Setting.HardWareFingerPrint = Nothing Then
                VSSettings.StringItem(SETTING_HARDWARE_FINGERPRINT) = HardwareFingerprint.Value()
                Setting.HardWareFingerPrint = VSSettings.StringItem(SETTING_HARDWARE_FINGERPRINT)
            End If
            If Register(Email, RegCode, RegExpires) = RegistrationResult.Success Then
                thingy = True
            Else
                thingy = False
            End If
            Console.WriteLine("IsRegistered Status: " & thingy.ToString)
            IsRegistered = thingy
        Catch ex As Exception
            DeveloperLog.LogError("Error with isRegistered function " & ex.Message & " " & ex.StackTrace)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Registers the WKMF
    ''' </summary>
    ''' <param name="email">Email of user</param>
    ''' <param name="regcode">Regcode of user</param>
    ''' <param name="expirationDate">Expire date of user</param>
    ''' <returns>RegistrationResult Object</returns>
    ''' <remarks></remarks>
    Public Function Register(email As String, regcode As String, expirationDate As Date) As RegistrationResult

        Dim responseString As String = ""

        Try
            Dim response As Byte()
            Dim values As String()

            If (Utilities.CheckForInternetConnection) Then

                Dim submission As String

                submission = String.Format(WHITE_KNIGHT_REGISTRATION_QUERY, email, Uri.EscapeDataString(regcode), Setting.HardWareFingerPrint, Setting.Ukey, Setting.UProcessID, Uri.EscapeDataString(Convert.ToString(Environment.OSVersion)))
                Using client = New WebClient()

                    client.Headers.Add(HTTP_CONTENT_TYPE_NAME, HTTP_CONTENT_TYPE)

                    response = client.UploadData(REGISTRATION_SCRIPT_LOCATION, HTTP_REQUEST_POST, System.Text.Encoding.ASCII.GetBytes(submission))
                    responseString = System.Text.Encoding.ASCII.GetString(response)
                    DeveloperLog.LogInfo("Email Submission Response for  " & email & " #")
                    Console.WriteLine("Email Submission Response for  " & email & " #")
                    values = responseString.Split("|"c)

                    If values.Length >= 5 Then
                        If values(0) = WHITE_KNIGHT_REGISTRATION_VALID Then


                            Setting.LocalEmail = email
                            Setting.LocalRegCode = regcode
                            expirationDate = New Date(Convert.ToInt32(values(3)), Convert.ToInt32(values(4)), Convert.ToInt32(values(5)))
                            Setting.LocalExpiryDate = expirationDate
                            VSSettings.DateTimeItem(SETTING_LOCAL_EXPIRY_DATE) = expirationDate
                            Return RegistrationResult.Success

                        Else

                            expirationDate = New Date(Convert.ToInt32(values(3)), Convert.ToInt32(values(4)), Convert.ToInt32(values(5)))
                            Setting.LocalExpiryDate = expirationDate
                            VSSettings.DateTimeItem(SETTING_LOCAL_EXPIRY_DATE) = expirationDate

                            If expirationDate < Date.Today Then

                                Setting.LocalEmail = email
                                Setting.LocalRegCode = regcode
                                Return RegistrationResult.Expired

                            Else
                                ''CANCELLED, DISABLED, NOTFOUND
                                Setting.LocalEmail = email
                                Setting.LocalRegCode = ""
                                Return RegistrationResult.Failed

                            End If

                        End If
                    Else
                        '' Bad response from server.
                        Return RegistrationResult.ServerReponseError
                    End If

                End Using
            End If

            Return RegistrationResult.Success

        Catch ex As Exception
            DeveloperLog.LogDebug("CheckRegistration.RegistrationResult.ServerResponse.Updating: " & responseString)
            responseString = "Check for Registration Error. [ " & ex.Message & " ] "
            Return RegistrationResult.InternetConnectionFailed
        End Try

    End Function

    ''' <summary>
    ''' Confirms registration
    ''' </summary>
    ''' <param name="email">Email of user</param>
    ''' <param name="regcode">Regcode of user</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public Function ConfirmRegistrationResults(email As String, regcode As String) As Boolean


        If email Is Nothing Then
            '' User Never selected an Email Address
            email = NONE
        End If
        If regcode Is Nothing Then
            '' User Never entered a Regcode
            regcode = NA
        End If

        Select Case Register(email, regcode, Setting.LocalExpiryDate)
            Case RegistrationResult.Success
                Result = True
                Message = INSTALL_SUCCESSFULL_MESSAGE
                ReasonForFailure = "Successfully Registered!"
                If email <> NONE Or regcode <> NA Then
                    Setting.IsFreeEdition = True
                End If
                Return Result

            Case RegistrationResult.Expired
                Result = False
                ReasonForFailure = PREMIUM_RENEW_MESSAGE
                Message = MESSAGE_FREE_EDITION
                Setting.IsFreeEdition = False
                Return Result

            Case RegistrationResult.Failed
                Result = False
                ReasonForFailure = PREMIUM_NOT_VALID_MESSAGE
                Message = PREMIUM_BROWSE_MESSAGE
                Setting.IsFreeEdition = False
                Return Result

            Case RegistrationResult.InternetConnectionFailed
                Result = False
                ReasonForFailure = INTERNET_FAILED_MESSAGE
                Message = CHECK_INTERNET_MESSAGE
                Setting.IsFreeEdition = False
                Return Result

            Case RegistrationResult.ServerReponseError
                Result = False
                ReasonForFailure = MESSAGE_FREE_EDITION
                Message = SOMETHING_WENT_WRONG_MESSAGE

        End Select

        Setting.IsFreeEdition = False

        Return Result

    End Function

End Class
