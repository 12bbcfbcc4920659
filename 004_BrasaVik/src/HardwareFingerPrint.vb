' Builds a machine fingerprint by reading properties from WMI classes, joining them with separator
' strings and hashing the result with MD5 into grouped hexadecimal text. Value computes it on the
' first call and caches it in a shared field, so later calls return the same string without
' querying WMI again; the cache is refilled only while it is empty. Each component helper
' concatenates several Identifier lookups. A lookup that finds no instance, or that throws while
' reading the property, contributes an empty string.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Management

Public Class HardwareFingerPrint
    Private Shared _fingerPrintValue As String = String.Empty

    Public Shared Function Value() As String
        If String.IsNullOrEmpty(_fingerPrintValue) Then
            _fingerPrintValue = GetHash(Strs._14 &
                                           HardwareId() &
                                           Strs._14 &
                                           BiosId() &
                                           Strs._287 &
                                           DiskId() &
                                           Strs._5 &
                                           MotherBoardId() &
                                           Strs._5 &
                                           OsSerialNumber() &
                                           Strs._5 &
                                           UserName())
        End If

        Return _fingerPrintValue
    End Function

    '''
    '''     USE MD5
    '''
    Private Shared Function GetHash(s As String) As String
        Using sec As MD5 = New MD5CryptoServiceProvider()
            ' ASCII encoding turns any non-ASCII character into '?' before hashing, so names that
            ' differ only in such characters hash the same.
            Dim enc As New ASCIIEncoding()
            Dim bt As Byte() = enc.GetBytes(s)

            Return GetHexString(sec.ComputeHash(bt))
        End Using
    End Function

    Private Shared Function GetHexString(bt As Byte()) As String
        Dim s As String = String.Empty

        ' Writes each byte as two uppercase hex digits, high nibble first; for example, byte 0x3C
        ' gives n2 = 3 and n1 = 12, which produces "3C". Strs._4 is appended after every second
        ' byte except the last, so a 16-byte MD5 hash yields 8 groups of 4 digits with 7
        ' separators.
        For i As Integer = 0 To bt.Length - 1
            Dim b As Byte = bt(i)
            Dim n As Integer, n1 As Integer, n2 As Integer
            n = CInt(b)
            n1 = n And 15
            n2 = (n >> 4) And 15
            If n2 > 9 Then
                s += ChrW(n2 - 10 + AscW("A")).ToString()
            Else
                s += n2.ToString()
            End If
            If n1 > 9 Then
                s += ChrW(n1 - 10 + AscW("A")).ToString()
            Else
                s += n1.ToString()
            End If
            If (i + 1) <> bt.Length AndAlso (i + 1) Mod 2 = 0 Then
                s += Strs._4
            End If
        Next

        Return s
    End Function

    '''
    '''     Return a hardware identifier.
    '''

    Private Shared Function Identifier(wmiClass As String, wmiProperty As String, wmiMustBeTrue As String) As String
        Dim result As String = ""
        Using mc As New ManagementClass(wmiClass)
            Dim moc As ManagementObjectCollection = mc.GetInstances()
            For Each mo As ManagementObject In moc
                'Only get the first one
                If mo(wmiMustBeTrue).ToString() = Strs._6 Then
                    If result = "" Then
                        Try
                            result = mo(wmiProperty).ToString()
                        Catch
                        End Try
                    End If
                End If
            Next
            Return result
        End Using
    End Function

    Private Shared Function Identifier(wmiClass As String, wmiProperty As String) As String
        Dim result As String = ""
        Using mc As New ManagementClass(wmiClass)
            Dim moc As ManagementObjectCollection = mc.GetInstances()
            For Each mo As ManagementObject In moc
                'Only get the first one
                If result = "" Then
                    Try
                        ' The value is formatted through Strs._2. If reading fails on this
                        ' instance, result stays empty and the next instance is tried.
                        result = String.Format(Strs._2, mo(wmiProperty))
                    Catch
                    End Try
                End If
            Next
            Return result
        End Using
    End Function

    '''
    '''     Return a hardware identifier, fallback to
    '''     alternative identifiers when the first one returns an empty value.
    '''

    Private Shared Function HardwareId() As String
        ' Falls back to alternative lookups in order while each one returns empty. The
        ' Strs._4/Strs._7 lookup is appended only when the first two lookups fail, whether or not
        ' the third or fourth lookup succeeded.
        Dim result As String = Identifier(Strs._7, Strs._2)
        If result = "" Then
            result = Identifier(Strs._2, Strs._4)
            If result = "" Then
                result = Identifier(Strs._1, Strs._2)
                If result = "" Then
                    result = Identifier(Strs._0, Strs._2)
                End If
                result += Identifier(Strs._4, Strs._7)
            End If
        End If
        Return result
    End Function

    Private Shared Function BiosId() As String
        Return _
            Identifier(Strs._2, Strs._6) & Identifier(Strs._2, Strs._1) &
            Identifier(Strs._1, Strs._7) &
            Identifier(Strs._5, Strs._2) &
            Identifier(Strs._1, Strs._2) & Identifier(Strs._8, Strs._6)
    End Function

    Private Shared Function MotherBoardId() As String
        Return Identifier(Strs._6, Strs._1) & Identifier(Strs._6, Strs._3) &
               Identifier(Strs._6, Strs._9) & Identifier(Strs._6, Strs._8)
    End Function

    Private Shared Function DiskId() As String
        ' The first lookup appears twice, so its value is included twice in the concatenation.
        Return Identifier(Strs._7, Strs._1) & Identifier(Strs._7, Strs._1) & _
     Identifier(Strs._1, Strs._1) & Identifier(Strs._2, Strs._1)
    End Function

    Private Shared Function OsSerialNumber() As String
        Return Identifier(Strs._8, Strs._2) & _
     Identifier(Strs._1, Strs._1)
    End Function

    Private Shared Function UserName() As String
        Return Identifier(Strs._9, Strs._7, Strs._8)
    End Function
End Class
