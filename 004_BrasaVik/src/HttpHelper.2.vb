Imports System.Net

Public Class HttpHelper
    ''' <summary>
    ''' Sends a snapshot to the server.
    ''' </summary>
    Public Shared Function PostSnapshot(csvlist As String) As String
        Dim result As String = ""
        If AppGlobals.v4 <> "" And AppGlobals.hostuid <> "" Then
            Try
                Dim replybytes As Byte()
                'prepare post data
                Dim requestString As String = String.Format(EncodingHelper.DecodeString("", 4), AppGlobals.v4, Uri.EscapeDataString(AppGlobals.hostuid), AppGlobals.hostid, csvlist)
                Using webClient As New System.Net.WebClient
                    webClient.Headers.Add(EncodingHelper.DecodeString("Mzl9OdWtR-KOB4E_NVbPS_4dyqiJ1Ms5C39BKWB2LyA", 1), EncodingHelper.DecodeString("2ycfceMDnC6IeMQZPglqugc2tg90Dh_czWPr5H0eEPc", 7))
                    replybytes = webClient.UploadData(EncodingHelper.DecodeString("I9LAbkY9kR9m0zacpB3t3k8tZm_TqTWytDkNAiM1lfU", 4), EncodingHelper.DecodeString("wsVFAzkaCI1hn9Dtu5O7Ctl9MtZTUwpMK2VBcMymT2E", 8), System.Text.Encoding.ASCII.GetBytes(requestString))
                    result = System.Text.Encoding.ASCII.GetString(replybytes)
                End Using
            Catch ex As Exception
                result = "Failed to post snapshot: " & ex.Message & "."
                DeveloperLog.LogError(result)
                DeveloperLog.LogError(vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
            End Try
        Else
            Console.WriteLine("Snapshot upload error: no credentials.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Sends a request to the server to reset the snapshot for this computer.
    ''' </summary>
    Public Shared Function ResetSnapshot() As String
        Dim result As String = ""
        If AppGlobals.v4 <> "" And AppGlobals.hostuid <> "" Then
            Try
                Dim replybytes As Byte()
                'prepare post data
                Dim requestString As String = String.Format(EncodingHelper.DecodeString("j4M_n0wlit3X17mIq2LXi8WtHWmLebA6_z7YI085eow", 2), AppGlobals.v4, Uri.EscapeDataString(AppGlobals.hostuid), AppGlobals.hostid)
                Using webClient As New System.Net.WebClient
                    webClient.Headers.Add(EncodingHelper.DecodeString("EA0I9z7e-orGLXUPi5PoEL8E54zo_WiueDj_NR7HZXI", 2), EncodingHelper.DecodeString("4F7FizYZkU3oR-8lPPXiXR5S3o_NgxkaoPig53bXq28", 1))
                    replybytes = webClient.UploadData(EncodingHelper.DecodeString("OwEHC3rs7ylhWqBx4FD06nEtDVpvhS2MV81H0wyWtCk", 3), EncodingHelper.DecodeString("Ag9KzhO3qYbDtKBc5YjIj7Xw0oX3lnUqSOB9y4c5PoU", 6), System.Text.Encoding.ASCII.GetBytes(requestString))
                    result = System.Text.Encoding.ASCII.GetString(replybytes)
                End Using
            Catch ex As Exception
                result = "Failed to reset snapshot: " & ex.Message & "."
                DeveloperLog.LogError(result)
                DeveloperLog.LogError(vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
            End Try
        Else
            Console.WriteLine("Snapshot reset error: no credentials.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Retrieves a list of processes that should be disabled on all local hosts.
    ''' </summary>
    Public Shared Function GetMasterProcessList() As List(Of ProcessItem)
        Dim masterpllist As New List(Of ProcessItem)
        Dim result As String = ""
        If AppGlobals.v4 <> "" And AppGlobals.hostuid <> "" Then
            Try
                If Utilities.CheckForInternetConnection() Then
                    Dim replybytes As Byte()
                    Dim qs As String = String.Format(EncodingHelper.DecodeString("dTsupLFlrnbEpbh58VnVygqVhOLVnAPQ0besq6ApAjM", 0), AppGlobals.v4, Uri.EscapeDataString(AppGlobals.hostuid), AppGlobals.hostid)
                    Using webClient As New System.Net.WebClient
                        webClient.Headers.Add(EncodingHelper.DecodeString("7vEpMrwFzCRVhHFa7elmY9jNNPVEh2QXhVZqievRdkk", 4), EncodingHelper.DecodeString("FFGtsYwRnxcIpuR-VGgiUgsUVXVV36cfYt33RDKPeAI", 8))
                        replybytes = webClient.UploadData(EncodingHelper.DecodeString("FFGtsYwRnxcIpuR-VGgiUgsUVXVV36cfYt33RDKPeAI", 8), EncodingHelper.DecodeString("3H3OgYal1769-QP4rTGCg6wrSCNOLHHx-udMkphjQjU", 5), System.Text.Encoding.ASCII.GetBytes(qs))
                        result = System.Text.Encoding.ASCII.GetString(replybytes)
                        Dim parts As String() = result.Split(",")
                        If (parts.Length > 1) Then
                            For Each part As String In parts
                                Dim fields As String() = part.Split("|")
                                Dim n As String = fields(0).ToLower
                                Dim p As String = fields(1).ToLower
                                Dim b As String = fields(2).ToLower
                                masterpllist.Add(New ProcessItem(0, n, p, b, Nothing))
                            Next
                        End If
                    End Using
                End If
            Catch ex As Exception
                result = "Failed to retrieve master process list: " & ex.Message & "."
                DeveloperLog.LogError(result)
                DeveloperLog.LogError(vbCrLf & ex.Message & vbCrLf & ex.StackTrace)
            End Try
        Else
            Console.WriteLine("Master list retrieval error: no credentials.")
        End If
        Return masterpllist
    End Function
End Class
