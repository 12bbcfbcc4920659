Imports BrasaVik.VoodooTalk

''' <summary>
''' The program's own start (BrasaVik.exe: My.Application makes My.Forms.Main) under Xvfb, in a folder of its own,
''' against the service stand-in. Windows are read and answered with xdotool (keys go to the window under the pointer: it is put in the middle, where the dialogs are).
''' </summary>
<Collection("Service")>
Public Class StartTests

    Private ReadOnly serviceFolder As String

    Public Sub New(fixture As BrasaVikServiceFixture)
        serviceFolder = fixture.Folder
    End Sub

    Private Shared Function StartProgram(folder As String) As Process
        Dim info As New ProcessStartInfo("mono", "BrasaVik.exe") With {.UseShellExecute = False, .WorkingDirectory = folder}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(info)
    End Function

    <Fact>
    Public Sub AFirstStartInstallsCpnAndEveryStartEndsAtTheExpiryCheck()
        Dim folder = Path.Combine(Path.GetTempPath(), "brasavik-start-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        For Each file In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            If Not Path.GetFileName(file).StartsWith("xunit") Then IO.File.Copy(file, Path.Combine(folder, Path.GetFileName(file)))
        Next
        IO.File.WriteAllText(Path.Combine(serviceFolder, "state"), "cpn=False")
        Try
            ' The first start finds no CPN at the service: it installs it and goes on. Each start runs up to the hard
            ' expiry date, which shows "Verification Error"; either answer ends the program (Yes, the default button,
            ' first tries to open the download page)
            For Each answer In {"Tab space", "Return"}
                Using program = StartProgram(folder)
                    Dim window = ""
                    For waited = 1 To 90
                        window = Xdo.Run("search --name ""Verification Error""")
                        If window <> "" OrElse program.WaitForExit(1000) Then Exit For
                    Next
                    Assert.NotEqual("", window)
                    Assert.False(program.HasExited)
                    For Each storageFile In {"VSSettings", "lb", "lc", "ld", "le"}
                        Assert.True(IO.File.Exists(Path.Combine(folder, storageFile)), storageFile)
                    Next
                    Xdo.Run("mousemove --polar 0 0 windowfocus " & window & " key " & answer)
                    Assert.True(program.WaitForExit(30000), answer)
                    Assert.Equal(255, program.ExitCode)
                End Using
                Using client As New BrasaVikClient()
                    Assert.True(client.IsCPNInstalled())
                End Using
            Next
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
