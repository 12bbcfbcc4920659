Imports System.Runtime.InteropServices

''' <summary>
''' Tells whether the foreground window covers its whole screen (a full-screen program is running).
''' </summary>
Public Class FullScreenDetector

    <DllImport("user32.dll")>
    Private Shared Function GetForegroundWindow() As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetDesktopWindow() As IntPtr
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetShellWindow() As IntPtr
    End Function

    <DllImport("user32.dll", SetLastError:=True)>
    Private Shared Function GetWindowRect(ByVal hWnd As IntPtr, ByRef lpRect As RECT) As Boolean
    End Function

    Public Shared Function IsFullScreenAppRunning() As Boolean
        Dim hWnd As IntPtr = GetForegroundWindow()
        If hWnd = IntPtr.Zero OrElse hWnd = GetDesktopWindow() OrElse hWnd = GetShellWindow() Then
            Return False
        End If

        Dim windowRect As RECT
        If Not GetWindowRect(hWnd, windowRect) Then
            Return False
        End If

        Dim screenBounds As Rectangle = Screen.FromHandle(hWnd).Bounds
        Return windowRect.Left <= screenBounds.Left AndAlso windowRect.Top <= screenBounds.Top AndAlso
               windowRect.Right >= screenBounds.Right AndAlso windowRect.Bottom >= screenBounds.Bottom
    End Function

End Class
