' Sends the subscriber's credentials and machine name to a remote service through WebClient
' uploads, with one shared function per request: posting a CSV snapshot, asking for a reset, and
' fetching a master process list. Each function first requires a non-empty subscriber ID and key
' from LocalSettings. It then builds the request body with String.Format, sends it as ASCII bytes
' and reads the reply as ASCII text. Exceptions raised inside each Try are logged through
' DeveloperLog and turned into an error string or a partial list. No state is kept between calls.
Option Compare Text

Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports VoodooBase64

Public Class HttpHelper

    ''' <summary>
    ''' Returns the server's reply as text, an error message if the request throws, or an empty
    ''' string when either credential is blank.
    ''' </summary>
    Public Shared Function PostSnapshot(csvlist As String) As String
        Dim result = ""
        ' And evaluates both comparisons; under Option Compare Text they are case-insensitive, but
        ' they only reject empty values.
        If LocalSettings.subscriberID <> "" And
           LocalSettings.subscriberKey <> "" Then

            Try

                ' The key and the CSV are passed through Uri.EscapeDataString, so their reserved
                ' characters are percent-encoded; the subscriber ID and machine name are inserted
                ' as they are.
                Dim postString = String.Format(Base64.Decode("JXNjayUmc2twYz0lcyZ2c2lkPSVzJmRhdGE9JXM="),
                                               LocalSettings.subscriberID,
                                               Uri.EscapeDataString(LocalSettings.subscriberKey),
                                               LocalSettings.machinename,
                                               Uri.EscapeDataString(csvlist))

                Using client = New WebClient()
                    'NOTE:  This Accept Header is CRITICAL, without it the post will fail!!
                    client.Headers.Add(Base64.Decode("QWNjZXB0"), Base64.Decode("VEVYVC9IVE1M"))
                    ' UploadData blocks until the reply arrives. ASCII encoding turns any
                    ' non-ASCII character into '?', which can only come from the unescaped ID or
                    ' machine name.
                    Dim mybytedata As Byte() = client.UploadData(Base64.Decode("Vk9PRE9PUFJPQw=="), Base64.Decode("UEFPVw=="), System.Text.Encoding.ASCII.GetBytes(postString))
                    result = System.Text.Encoding.ASCII.GetString(mybytedata)
                End Using
            Catch ex As Exception
                ' The error text becomes the return value, so callers get it in place of a server
                ' reply.
                result = Base64.Decode("UE9TVCBGQUlMLiBFeGNlcHRpb249") + ex.Message + Base64.Decode("")
                DeveloperLog.LogError(result)
                ' The second log entry adds the stack trace to the message.
                DeveloperLog.LogError(Base64.Decode("VkJTLmNsaWVudC5kb3dubG9hZFN0cmluZygpLkV4Y2VwdGlvbiA9IA==") + ex.Message + Base64.Decode("") + ex.StackTrace)
            End Try
        Else
            ' Blank credentials only produce console output, and the empty result is returned.
            Console.WriteLine(Base64.Decode("Tm8gbWV0aG9kIHRvIHVwZGF0ZSBub3Q="))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Follows the same flow as PostSnapshot, but the body carries only the credentials and machine
    ''' name, with no CSV data.
    ''' </summary>
    Public Shared Function ResetSnapshot() As String
        Dim result = ""
        If LocalSettings.subscriberID <> "" And
           LocalSettings.subscriberKey <> "" Then

            Try

                Dim postString = String.Format(Base64.Decode("JXNjayUmc2twYz0lcw=="),
                                               LocalSettings.subscriberID,
                                               Uri.EscapeDataString(LocalSettings.subscriberKey),
                                               LocalSettings.machinename)

                Using client = New WebClient()
                    'NOTE:  This Accept Header is CRITICAL, without it the post will fail!!
                    client.Headers.Add(Base64.Decode("QWNjZXB0"), Base64.Decode(""))
                    Dim mybytedata As Byte() = client.UploadData(Base64.Decode("T1BUSU9OU1BST0M="), Base64.Decode("UE9TVA=="), System.Text.Encoding.ASCII.GetBytes(postString))
                    result = System.Text.Encoding.ASCII.GetString(mybytedata)
                End Using
            Catch ex As Exception
                result = Base64.Decode("UE9TVCBGQUlMLiBFeGNlcHRpb249") + ex.Message + Base64.Decode("VA==")
                DeveloperLog.LogError(result)
                DeveloperLog.LogError(Base64.Decode("Q1NWLmNsaWVudC5kb3dubG9hZFN0cmluZygpLkV4Y2VwdGlvbiA9IA==") + ex.Message + Base64.Decode("IA==") + ex.StackTrace)
            End Try
        Else
            Console.WriteLine(Base64.Decode("Tm8gbWV0aG9kIHRvIHVwZGF0ZSBub3Q="))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Pulls the current list of MasterProcessList items from VFT
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function GetMasterProcessList() As List(Of ProcessItem)
        ' mpList is returned on every path, so callers get an empty or partly filled list, never
        ' Nothing.
        Dim mpList As New List(Of ProcessItem)
        Dim result = ""
        If LocalSettings.subscriberID <> "" And
           LocalSettings.subscriberKey <> "" Then

            Try

                ' Also requires the sync setting and a reachable connection; otherwise the empty
                ' list comes back with nothing logged.
                If LocalSettings.method_syncmasterlist = True AndAlso Utilities.CheckForInternetConnection() Then

                    Dim postString = String.Format(Base64.Decode("JXNjayUmc2twcz0lcyZzdmlkPSVz"),
                                                   LocalSettings.subscriberID,
                                                   Uri.EscapeDataString(LocalSettings.subscriberKey),
                                                   LocalSettings.machinename)

                    Using client = New WebClient()
                        'NOTE:  This Accept Header is CRITICAL, without it the post will fail!!
                        client.Headers.Add(Base64.Decode("QWNjZXB0"), Base64.Decode("VEVYVC9IVE1M"))
                        Dim mybytedata As Byte() = client.UploadData(Base64.Decode("T1BUSU9OU1BST0M="), Base64.Decode("UE9TVA=="), System.Text.Encoding.ASCII.GetBytes(postString))
                        result = System.Text.Encoding.ASCII.GetString(mybytedata)

                        ' The reply is read as comma-separated records, each split on pipes into
                        ' path, hash and method. For example, "a.exe|h1|x,b.exe|h2|y" gives two
                        ' items.
                        Dim lines = result.Split(","c)

                        ' A reply with no comma yields one element and is skipped, so a
                        ' single-record list is never loaded.
                        If lines.Length > 1 Then

                            For Each strLine In lines
                                ' A record with fewer than three fields throws
                                ' IndexOutOfRangeException, which is caught below; items added
                                ' before it stay in the list.
                                Dim fields = strLine.Split("|"c)
                                Dim path = fields(0).ToLower
                                Dim hash = fields(1).ToLower
                                Dim method = fields(2).ToLower
                                ' All three strings are lowercased, and each item gets 0 as its
                                ' first argument and Nothing as its last.
                                mpList.Add(New ProcessItem(0, path, hash, method, Nothing))

                            Next

                        End If
                    End Using

                End If

            Catch ex As Exception
                ' This text is only logged; the function still returns mpList.
                result = Base64.Decode("RmFpbGVkIHRvIHVwbG9hZCBzbmFwc2hvdC4gRXhjZXB0aW9uID0g") + ex.Message + Base64.Decode("VA==")
                DeveloperLog.LogError(result)
                DeveloperLog.LogError(Base64.Decode("VlNJLmNsaWVudC5kb3dubG9hZFN0cmluZygpLkV4Y2VwdGlvbiA9IA==") + ex.Message + Base64.Decode("IA==") + ex.StackTrace)
            End Try
        Else
            Console.WriteLine(Base64.Decode("Tm8gbWV0aG9kIHRvIHVwZGF0ZSBub3Q="))
        End If
        Return mpList
    End Function
End Class
