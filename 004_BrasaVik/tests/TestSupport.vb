Imports BrasaVik

' The tests share static state (the settings file, the running Main form, the service stand-in's port): one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program's Main form made through My.Forms, as the program's classes reach it, its Load not run (the hard expiry
''' check there ends every start). Its settings and storage files, beside the program, are made anew first.
''' </summary>
Public Class MainFormFixture
    Implements IDisposable

    Public ReadOnly Form As Main

    Public Sub New()
        For Each file In {VSSettings.FilePath, Main.Path.lb, Main.Path.lc, Main.Path.ld, Main.Path.le}
            IO.File.Delete(file)
        Next
        VSSettings.FilePath = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "VSSettings")
        Storage.InitializeUserLogFileSchema(Main.Path.lb)
        Storage.InitializeSnapShotFileSchema(Main.Path.lc)
        Storage.InitializeCommandLineFileSchema(Main.Path.ld)
        Storage.InitializeQuarantineFileSchema(Main.Path.le)
        Form = BrasaVik.My.MyProject.Forms.Main
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.TrayIcon.Visible = False
    End Sub
End Class
