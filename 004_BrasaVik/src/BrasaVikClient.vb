Namespace VoodooTalk

    ''' <summary>
    ''' Client of the background service (IBrasaVik); its endpoint is in App.config.
    ''' </summary>
    Public Class BrasaVikClient
        Inherits System.ServiceModel.ClientBase(Of IBrasaVik)
        Implements IBrasaVik

        ''' <summary>
        ''' Makes a call outside the calling thread's synchronization context: on the form's thread, Mono's client may
        ''' post the reply to that thread, which waits for it until the call times out.
        ''' </summary>
        Private Shared Function Calling(Of T)(operation As Func(Of T)) As T
            Dim context = Threading.SynchronizationContext.Current
            Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
            Try
                Return operation()
            Finally
                Threading.SynchronizationContext.SetSynchronizationContext(context)
            End Try
        End Function

        Private Shared Sub Calling(operation As Action)
            Calling(Function()
                        operation()
                        Return True
                    End Function)
        End Sub

        Public Sub TakeSnapshot() Implements IBrasaVik.TakeSnapshot
            Calling(Sub() Channel.TakeSnapshot())
        End Sub

        Public Function IsCPNInstalled() As Boolean Implements IBrasaVik.IsCPNInstalled
            Return Calling(Function() Channel.IsCPNInstalled())
        End Function

        Public Function InstallCPN() As Boolean Implements IBrasaVik.InstallCPN
            Return Calling(Function() Channel.InstallCPN())
        End Function

        Public Function AutoStartWithWindows(mode As Boolean) As Boolean Implements IBrasaVik.AutoStartWithWindows
            Return Calling(Function() Channel.AutoStartWithWindows(mode))
        End Function

        Public Function GetSHA256(fileName As String) As String Implements IBrasaVik.GetSHA256
            Return Calling(Function() Channel.GetSHA256(fileName))
        End Function

        Public Function GetParentProcess(processId As Integer) As Integer Implements IBrasaVik.GetParentProcess
            Return Calling(Function() Channel.GetParentProcess(processId))
        End Function

        Public Function GetExploitParentProcess(processId As Integer) As Integer Implements IBrasaVik.GetExploitParentProcess
            Return Calling(Function() Channel.GetExploitParentProcess(processId))
        End Function

        Public Sub QuarantineFile(Source As String, Destination As String) Implements IBrasaVik.QuarantineFile
            Calling(Sub() Channel.QuarantineFile(Source, Destination))
        End Sub
    End Class

End Namespace
