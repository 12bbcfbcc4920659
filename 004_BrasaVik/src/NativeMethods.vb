Imports System.Runtime.InteropServices

''' <summary>
''' Win32 API P/Invokes of the Main form.
''' </summary>
Friend Class NativeMethods

    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Friend Shared Function FindWindow(ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    End Function

End Class
