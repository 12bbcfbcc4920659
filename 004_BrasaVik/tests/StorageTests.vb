Imports BrasaVik

''' <summary>
''' The storages (SQLite files) through their own code, each on a file in a temporary folder.
''' </summary>
Public Class StorageTests
    Implements IDisposable

    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "brasavik-tests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(folder, True)
    End Sub

    Private Function NewFile(name As String) As String
        Return Path.Combine(folder, name)
    End Function

    <Fact>
    Public Sub SettingsAreReadBackByTypeAndAMissingKeyIsAnError()
        Dim file = NewFile("settings")
        Assert.True(Storage.InitializeSettingsFileSchema(file))
        Dim settings As New SettingsStorage(file)
        Dim stamp = New DateTime(2026, 12, 14, 10, 30, 0)

        settings.SetValue("text", "it's")
        settings.SetValue("flag", True)
        settings.SetValue("count", 42)
        settings.SetValue("when", stamp)
        settings.SetValue("ratio", 0.25)
        settings.SetValue("count", 43)

        Assert.Equal("it's", settings.GetStringValue("text"))
        Assert.True(settings.GetBooleanValue("flag"))
        Assert.Equal(43, settings.GetIntegerValue("count"))
        Assert.Equal(stamp, settings.GetDateValue("when"))
        Assert.Equal(0.25, settings.GetDoubleValue("ratio"))
        Assert.Equal(43, settings("count"))
        ' Doubles are stored in the invariant form: read back the same where the decimal separator is a comma
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal(0.25, settings.GetDoubleValue("ratio"))
            Assert.Equal(0.25, settings("ratio"))
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Throws(Of ArgumentException)(Function() settings.GetIntegerValue("text"))
        Assert.Throws(Of ArgumentException)(Function() settings("missing"))
        Assert.True(settings.DeleteValue("text"))
        Assert.False(settings.IsKeyAvailable("text"))
    End Sub

    <Fact>
    Public Sub VSSettingsCreatesItsFileAndReadsDefaultsForKeysNotStored()
        VSSettings.FilePath = NewFile("VSSettings")
        Assert.False(VSSettings.BooleanItem("FirstRunQuery"))
        VSSettings.BooleanItem("FirstRunQuery") = True
        VSSettings.StringItem("RegKey") = "key"
        Assert.True(VSSettings.BooleanItem("FirstRunQuery"))
        Assert.Equal("key", VSSettings.StringItem("RegKey"))
        VSSettings.Reset()
        Assert.Null(VSSettings.StringItem("RegKey"))
    End Sub

    <Fact>
    Public Sub SnapshotAddsListsFindsAndRemovesProcesses()
        Dim file = NewFile("snapshot")
        Assert.True(Storage.InitializeSnapShotFileSchema(file))
        Dim snapshot As New SnapShotStorage(file)
        Dim item As New ProcessItem(0, "tool.exe", "/opt/tool.exe", "ab12", Nothing) With {.ScanResult = 3}

        Assert.True(snapshot.AddProcess(item))
        Assert.True(snapshot.DoesProcessExists(item))
        Assert.Equal(3, snapshot.GetScanResult(item))
        Dim listed = snapshot.GetAllProcess().Single()
        Assert.Equal(item, listed)

        snapshot.RemoveProcess(listed)
        Assert.False(snapshot.DoesProcessExists(item))
        Assert.Empty(snapshot.GetAllProcess())
    End Sub

    <Fact>
    Public Sub UserLogIsReadBackForItsOwnSidOnly()
        Dim file = NewFile("userlog")
        Assert.True(Storage.InitializeUserLogFileSchema(file))
        Dim log As New UserLogStorage(file)
        Dim stamp = New DateTime(2026, 12, 14, 9, 0, 0)

        Assert.True(log.AddUserLog(New UserLogItem(stamp, "S-1-5-21-1", "Denied", "bad.exe", "/tmp/bad.exe", "ff00")))
        Assert.True(log.AddUserLog(New UserLogItem(stamp, "S-1-5-21-2", "Allowed", "good.exe", "/tmp/good.exe", "00ff")))

        Dim entry = log.GetUserLog("S-1-5-21-1").Single()
        Assert.Equal(stamp, entry.DateTime)
        Assert.Equal("Denied", entry.Action)
        Assert.Equal("bad.exe", entry.Process)
        Assert.Equal("/tmp/bad.exe", entry.Path)
        Assert.Equal("ff00", entry.Hash)
    End Sub

    <Fact>
    Public Sub CommandLinesAreAddedOnceListedFoundAndRemoved()
        Dim file = NewFile("commandlines")
        Assert.True(Storage.InitializeCommandLineFileSchema(file))
        Dim lines As New CommandLineStorage(file)

        Assert.True(lines.AddCommandLine("cmd /c echo one"))
        Assert.False(lines.AddCommandLine("cmd /c echo one"))
        Assert.True(lines.AddCommandLine("cmd /c echo two"))
        Assert.True(lines.DoesCommandLineExists("cmd /c echo two"))
        Assert.Equal({"cmd /c echo one", "cmd /c echo two"}, lines.GetAllCommandLines())

        lines.RemoveItem("cmd /c echo one")
        Assert.False(lines.DoesCommandLineExists("cmd /c echo one"))
        Assert.Equal({"cmd /c echo two"}, lines.GetAllCommandLines())
    End Sub
End Class
