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

''' <summary>
''' xdotool on the tests' X display (the tests run under Xvfb): reads windows and answers them.
''' </summary>
Public NotInheritable Class Xdo

    Public Shared Function Run(arguments As String) As String
        Using tool = Process.Start(New ProcessStartInfo("xdotool", arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
            Dim output = tool.StandardOutput.ReadToEnd()
            tool.WaitForExit()
            Return output.Trim()
        End Using
    End Function

    ''' <summary>
    ''' Runs the action while every window that comes up (a modal dialog would block the test) is answered with the key.
    ''' </summary>
    Public Shared Sub Answering(key As String, action As Action)
        Answering(Sub() Run("key " & key), action)
    End Sub

    ''' <summary>
    ''' Runs the action while the answer is given every half second (a modal dialog would block the test).
    ''' </summary>
    Public Shared Sub Answering(answer As Action, action As Action)
        Dim done As New Threading.ManualResetEvent(False)
        Dim answerer As New Threading.Thread(Sub()
                                                 While Not done.WaitOne(500)
                                                     answer()
                                                 End While
                                             End Sub)
        answerer.Start()
        Try
            action()
        Finally
            done.Set()
            answerer.Join()
        End Try
    End Sub
End Class
