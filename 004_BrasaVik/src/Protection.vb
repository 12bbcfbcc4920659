''' <summary>
''' Protection set-up done while the Main form loads (Main.Load).
''' </summary>
Public NotInheritable Class Protection

    ' Ids of the running Chrome processes
    Public Shared ReadOnly ChromeTracker As New List(Of String)

    ''' <summary>
    ''' Sets the stored protection mode
    ''' </summary>
    Public Shared Sub SetMode(mode As VSMode)
        Configs.CurrentVSMode = mode
    End Sub

    Public Shared Function CheckInternetConnectivity() As Boolean
        Return Utilities.CheckForInternetConnection()
    End Function

    Public Shared Sub InitializeChromeTracker()
        ChromeTracker.Clear()
        For Each p As Process In Process.GetProcessesByName(BROWSER_CHROME)
            ChromeTracker.Add(CStr(p.Id))
        Next
    End Sub

End Class

''' <summary>
''' Version of the running system.
''' </summary>
Public NotInheritable Class SystemInfo
    Public Shared ReadOnly WindowsVersion As String = Environment.OSVersion.Version.Major & "." & Environment.OSVersion.Version.Minor
End Class

''' <summary>
''' Display scaling (MiniPrompt picks its font size by it); the Main form measures it while it loads.
''' </summary>
Public NotInheritable Class Versions
    Public Shared ReadOnly Property VersionOfWindows As Single
        Get
            Return DPI_SCALE
        End Get
    End Property
End Class

''' <summary>
''' Leaves nothing behind when the program has to exit (Main.Shown): the tray icon goes.
''' </summary>
Public NotInheritable Class BrasaVikRemover
    Public Shared Sub Dispose()
        MainModule.Default.GetMain().TrayIcon.Dispose()
    End Sub
End Class

''' <summary>
''' Gives the running Main form on any thread (My.Forms keeps one instance per thread): the form registers
''' itself when it is made.
''' </summary>
Public NotInheritable Class MainModule
    Public Shared ReadOnly [Default] As New MainModule

    Friend RunningMain As Main

    Public Function GetMain() As Main
        Return If(RunningMain, My.Forms.Main)
    End Function
End Class
