Imports System.Runtime.InteropServices

''' <summary>
''' Slides a window in or out (MiniPrompt).
''' </summary>
Public NotInheritable Class FormHelper

    Private Const AW_HIDE As Integer = &H10000
    Private Const AW_ACTIVATE As Integer = &H20000
    Private Const AW_SLIDE As Integer = &H40000
    Private Const AW_VER_POSITIVE As Integer = &H4
    Private Const AW_VER_NEGATIVE As Integer = &H8

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function AnimateWindow(ByVal hWnd As IntPtr, ByVal dwTime As Integer, ByVal dwFlags As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Shows (or hides) the form by sliding it downwards from its top edge, or upwards from its bottom edge.
    ''' </summary>
    Public Shared Sub AnimateWindow(ByVal form As Form, ByVal show As Boolean, ByVal fromTop As Boolean)
        AnimateWindow(form.Handle, 250, AW_SLIDE Or If(show, AW_ACTIVATE, AW_HIDE) Or If(fromTop, AW_VER_POSITIVE, AW_VER_NEGATIVE))
    End Sub

End Class
