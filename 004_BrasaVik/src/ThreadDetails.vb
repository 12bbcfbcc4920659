' Holds a reusable pair of manual-reset events and a Used flag, for signalling that some work has
' started and finished. Setting Used to True closes both events and replaces them with new
' unsignaled ones, so any event fetched earlier is then closed. Setting Used to False only records
' the flag.
Imports System.Threading

Public Class ThreadDetails
    Implements IDisposable

    Private mStartedEvent As New ManualResetEvent(False)
    Private mDoneEvent As New ManualResetEvent(False)
    Private mUsed As Boolean = False

    Public Property Used() As Boolean
        Get
            Return mUsed
        End Get
        Set(ByVal value As Boolean)
            mUsed = value
            If value = True Then
                mStartedEvent.Close()
                mDoneEvent.Close()
                mStartedEvent = New ManualResetEvent(False)
                mDoneEvent = New ManualResetEvent(False)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Replacing an event through this setter or the DoneEvent setter does not close the event it
    ''' replaces.
    ''' </summary>
    Public Property StartedEvent() As ManualResetEvent
        Get
            Return mStartedEvent
        End Get
        Set(ByVal value As ManualResetEvent)
            mStartedEvent = value
        End Set
    End Property

    Public Property DoneEvent() As ManualResetEvent
        Get
            Return mDoneEvent
        End Get
        Set(ByVal value As ManualResetEvent)
            mDoneEvent = value
        End Set
    End Property

    'IDisposable Support
    Private disposed As Boolean

    ''' <summary>
    ''' Closes the two current events only on the first call; later calls just set the flag again.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposed Then
            If disposing Then
                mStartedEvent.Close()
                mDoneEvent.Close()
            End If
        End If
        disposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
