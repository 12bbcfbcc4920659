Namespace VoodooTalk

    ''' <summary>
    ''' Client of the background service (IBrasaVik); its endpoint is in App.config.
    ''' </summary>
    Public Class BrasaVikClient
        Inherits System.ServiceModel.ClientBase(Of IBrasaVik)
        Implements IBrasaVik

        Public Sub TakeSnapshot() Implements IBrasaVik.TakeSnapshot
            Channel.TakeSnapshot()
        End Sub

        Public Function IsCPNInstalled() As Boolean Implements IBrasaVik.IsCPNInstalled
            Return Channel.IsCPNInstalled()
        End Function

        Public Function InstallCPN() As Boolean Implements IBrasaVik.InstallCPN
            Return Channel.InstallCPN()
        End Function

        Public Function AutoStartWithWindows(mode As Boolean) As Boolean Implements IBrasaVik.AutoStartWithWindows
            Return Channel.AutoStartWithWindows(mode)
        End Function

        Public Function GetSHA256(fileName As String) As String Implements IBrasaVik.GetSHA256
            Return Channel.GetSHA256(fileName)
        End Function

        Public Function GetParentProcess(processId As Integer) As Integer Implements IBrasaVik.GetParentProcess
            Return Channel.GetParentProcess(processId)
        End Function

        Public Function GetExploitParentProcess(processId As Integer) As Integer Implements IBrasaVik.GetExploitParentProcess
            Return Channel.GetExploitParentProcess(processId)
        End Function

        Public Sub QuarantineFile(Source As String, Destination As String) Implements IBrasaVik.QuarantineFile
            Channel.QuarantineFile(Source, Destination)
        End Sub
    End Class

End Namespace
