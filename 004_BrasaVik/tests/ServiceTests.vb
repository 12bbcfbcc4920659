Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports BrasaVik.VoodooTalk

''' <summary>
''' Starts the service stand-in (stubs/BrasaVikService, built beforehand) on a state folder of its own, for the program
''' that the tests run here (its storage beside them), stops it after.
''' </summary>
Public Class BrasaVikServiceFixture
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "brasavik-service-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly service As Process

    Public Sub New()
        Directory.CreateDirectory(Folder)
        Dim exe = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../../stubs/BrasaVikService/bin/Debug/net48/BrasaVikService.exe"))
        Dim address = New BrasaVikClient().Endpoint.Address.Uri.ToString()
        service = Process.Start(New ProcessStartInfo("mono", """" & exe & """ """ & AppDomain.CurrentDomain.BaseDirectory & """ """ & Folder & """ " & address) With {.UseShellExecute = False})
        Try
            Using sc As New ServiceController("")
                sc.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(30))
            End Using
        Catch
            Dispose()
            Throw
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        service.Kill()
        service.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>
''' The tests that need the service stand-in, the running Main form, or both.
''' </summary>
<CollectionDefinition("Service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of BrasaVikServiceFixture), ICollectionFixture(Of MainFormFixture)
End Class

''' <summary>
''' Each IBrasaVik operation through the program's BrasaVikClient against the service stand-in, on files the test makes.
''' </summary>
<Collection("Service")>
Public Class ServiceTests

    Private ReadOnly folder As String

    Public Sub New(fixture As BrasaVikServiceFixture)
        folder = fixture.Folder
    End Sub

    Private Shared Function Sha256Hex(file As String) As String
        Using sha = SHA256.Create()
            Return String.Concat(sha.ComputeHash(IO.File.ReadAllBytes(file)).Select(Function(b) b.ToString("x2")))
        End Using
    End Function

    <Fact>
    Public Sub FormLoadServiceCheckFindsTheServiceRunning()
        Using sc As ServiceController = New ServiceController("")
            sc.Refresh()
            If (sc.Status <> ServiceControllerStatus.Running) Then
                sc.WaitForStatus(ServiceControllerStatus.Running, New TimeSpan(0, 0, 1, 0, 0))
            End If
            Assert.Equal(ServiceControllerStatus.Running, sc.Status)
        End Using
    End Sub

    <Fact>
    Public Sub GetSHA256GivesLowercaseHexOrEmptyForAMissingFile()
        Dim file = Path.Combine(folder, "hashed.exe")
        IO.File.WriteAllText(file, "some program")
        Using client As New BrasaVikClient()
            Assert.Equal(Sha256Hex(file), client.GetSHA256(file))
            Assert.Equal(64, client.GetSHA256(file).Length)
            Assert.Equal("", client.GetSHA256(Path.Combine(folder, "missing.exe")))
        End Using
    End Sub

    <Fact>
    Public Sub GetParentProcessGivesTheParentOfAChildOrMinusOne()
        Using child = Process.Start(New ProcessStartInfo("sleep", "30") With {.UseShellExecute = False}), client As New BrasaVikClient()
            Assert.Equal(Process.GetCurrentProcess().Id, client.GetParentProcess(child.Id))
            child.Kill()
            child.WaitForExit()
            Assert.Equal(-1, client.GetParentProcess(child.Id))
        End Using
    End Sub

    <Fact>
    Public Sub GetExploitParentProcessGivesTheParentOfAChild()
        Using child = Process.Start(New ProcessStartInfo("sleep", "30") With {.UseShellExecute = False}), client As New BrasaVikClient()
            Assert.Equal(Process.GetCurrentProcess().Id, client.GetExploitParentProcess(child.Id))
            child.Kill()
        End Using
    End Sub

    <Fact>
    Public Sub QuarantineFileMovesTheFile()
        Dim source = Path.Combine(folder, "bad.exe")
        Dim destination = Path.Combine(folder, "quarantined")
        IO.File.WriteAllText(source, "bad program")
        Using client As New BrasaVikClient()
            client.QuarantineFile(source, destination)
        End Using
        Assert.False(IO.File.Exists(source))
        Assert.Equal("bad program", IO.File.ReadAllText(destination))
    End Sub

    <Fact>
    Public Sub InstallCPNInstallsItWhereItWasNot()
        IO.File.WriteAllText(Path.Combine(folder, "state"), "cpn=False")
        Using client As New BrasaVikClient()
            Assert.False(client.IsCPNInstalled())
            Assert.True(client.InstallCPN())
            Assert.True(client.IsCPNInstalled())
        End Using
    End Sub

    <Fact>
    Public Sub AutoStartWithWindowsKeepsTheFlag()
        Using client As New BrasaVikClient()
            Assert.True(client.AutoStartWithWindows(True))
            Assert.Contains("autostart=True", IO.File.ReadAllLines(Path.Combine(folder, "state")))
            Assert.True(client.AutoStartWithWindows(False))
            Assert.Contains("autostart=False", IO.File.ReadAllLines(Path.Combine(folder, "state")))
        End Using
    End Sub

    <Fact>
    Public Sub TakeSnapshotPutsTheProgramsIntoTheProgramsSnapshotStorage()
        Using client As New BrasaVikClient()
            client.TakeSnapshot()
            Dim snapshot = New SnapShotStorage(Main.Path.lc).GetAllProcess()
            For Each program In {"/usr/bin/env", "/usr/bin/xdotool"}
                Assert.Single(snapshot, New ProcessItem(0, program, program, client.GetSHA256(program), Nothing))
            Next
        End Using
    End Sub
End Class
