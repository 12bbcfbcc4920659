' STAND-IN for the Windows Service Control Manager: Mono's System.ServiceProcess.ServiceController throws
' NotImplementedException on Linux. BrasaVik.vbproj compiles this file into the program only when it is built off
' Windows; it then sits in the program's root namespace, so Main's `ServiceController` binds to it before
' System.ServiceProcess. The one service is the BrasaVikService stand-in (stubs/BrasaVikService): it is Running while
' the endpoint of BrasaVikClient (App.config) answers a call, else Stopped. The service name is taken as it is.
Imports System.ServiceProcess

Public Class ServiceController
    Implements IDisposable

    Private currentStatus As ServiceControllerStatus

    Public Sub New(name As String)
        Refresh()
    End Sub

    Public ReadOnly Property Status As ServiceControllerStatus
        Get
            Return currentStatus
        End Get
    End Property

    Public Sub Refresh()
        ' A call that the service answers (a bare connection left unanswered can stall Mono's HTTP listener)
        Dim client As New VoodooTalk.BrasaVikClient()
        client.InnerChannel.OperationTimeout = TimeSpan.FromSeconds(10)
        Try
            client.IsCPNInstalled()
            client.Close()
            currentStatus = ServiceControllerStatus.Running
        Catch ex As Exception When TypeOf ex Is ServiceModel.CommunicationException OrElse TypeOf ex Is Global.System.TimeoutException
            client.Abort()
            currentStatus = ServiceControllerStatus.Stopped
        End Try
    End Sub

    ''' <summary>
    ''' Waits for the status, checking every 250 ms; throws System.ServiceProcess.TimeoutException when the time is up.
    ''' </summary>
    Public Sub WaitForStatus(desiredStatus As ServiceControllerStatus, timeout As TimeSpan)
        Dim deadline = DateTime.UtcNow + timeout
        Refresh()
        Do While currentStatus <> desiredStatus
            If DateTime.UtcNow >= deadline Then
                Throw New System.ServiceProcess.TimeoutException("Time out has expired and the operation has not been completed.")
            End If
            Threading.Thread.Sleep(250)
            Refresh()
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
