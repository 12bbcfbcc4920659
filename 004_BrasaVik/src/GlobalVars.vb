Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

''' <summary>
''' State and options of the new-process handlers. NewProcessHandlerXP names them GlobalVars.*; NewProcessHandler's
''' names for the same options (blockCmd, trustWindows, ...) point here; the rest of its globals stand here by their
''' own names. Nothing sets the options but the handlers: they keep their defaults.
''' </summary>
Public Module GlobalVars
    Public IsDisabling As Boolean
    Public UnkillableProcessCache As New List(Of String)
    Public CheckedProcessCache As New List(Of String)
    Public SelectedProcess As ProcessItem
    Public authResult, AuthResultCode, AuthMethod As String
    Public PasswordAccepted As Boolean
    Public EnableSystemProcessRestrictions, EnableProgramFilesWhitelist, SmartModeIsDisabled, EnableSmartWhitelist As Boolean
    Public PrevProcPath As String
    Public WhitelistedDirectories As New List(Of String)
    Public Windows_Script_Host, Windows_Script_Host2, rundll32, copy, Cmd, PowerShell, RegistryEditor, RegistrySevice, Java As Boolean

    Public allowNextHash, exploitProtection, trustChildProcesses, allowWWAHostRunning As Boolean
    Public allowedHash, passwordReason, trustedParentName As String
    Public trustedParentId As Integer = -1

    ' Process names the exploit and parent checks compare with (hidden).
    Public Const exeflm = "", exezms = "", exedllhst = "", exerundll32 = "", exewuaucvt = "", exeiuserv = "", exedllmig = "",
        exedllwmi = "", exewinlogon = "", exeuserinit = "", exeuac = "", exelorvm = "", exemrtnot = "", exeosk = "", exependown = "",
        exepersitu = "", exeprocentima = "", exepronotien = "", exepromptreco = "", exeprotstack = "", exeexplore = "", exewfsecgrp = "",
        exeapphost = "", exebackgro = "", execertutil = "", execlrjit = "", execonsent = "", execscript = "", exechakra = "",
        exedatasvcus = "", exedeviceca = "", exedevicedi = "", exedpapimig = "", exedxcapser = ""
End Module

''' <summary>
''' The whitelist (the running Main's snapshot storage) and the command-line store (its command-line storage).
''' </summary>
Public Class NameManager
    Public Shared ReadOnly RoamingPath As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData).ToLower
    Public Shared ReadOnly LocalAppDataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData).ToLower

    Public Shared Function GetWhitelist() As IList(Of ProcessItem)
        Return MainModule.Default.GetMain.snapshotStorage.GetAllProcess()
    End Function

    Public Shared Sub AddToWhitelist(item As ProcessItem)
        If Not GetWhitelist().Contains(item) Then MainModule.Default.GetMain.snapshotStorage.AddProcess(item)
    End Sub

    ''' <summary>A path the user denied in a prompt (UserPrompt's deny adds it).</summary>
    Public Shared Function IsBlacklisted(item As ProcessItem) As Boolean
        Return BlockedItems.Any(Function(b) b.Path = item.ProcessPath)
    End Function

    ''' <summary>A path under one of the excluded (trusted) folders.</summary>
    Public Shared Function IsTrusted(item As ProcessItem) As Boolean
        Return ExclusionItems.Any(Function(folder) Not String.IsNullOrEmpty(folder) AndAlso item.ProcessPath.StartsWith(folder))
    End Function

    Public Shared Sub AddCommandLine(commandLine As String)
        If Not MainModule.Default.GetMain.commandlineStorage.DoesCommandLineExists(commandLine) Then MainModule.Default.GetMain.commandlineStorage.AddCommandLine(commandLine)
    End Sub
End Class

''' <summary>
''' NewProcessHandlerXP's names for NameManager.
''' </summary>
Public Class TrainingManager
    Inherits NameManager

    Public Shared ReadOnly ProgramFilesDirectory As String = RoamingPath
    Public Shared ReadOnly ProgramFilesDirectory2 As String = LocalAppDataPath

    Public Shared Function GetProcessItems() As IList(Of ProcessItem)
        Return GetWhitelist()
    End Function

    Public Shared Sub TrainProcess(item As ProcessItem)
        AddToWhitelist(item)
    End Sub

    Public Shared Function IsApprovedProcess(item As ProcessItem) As Boolean
        Return IsBlacklisted(item)
    End Function

    Public Shared Function IsTrainingDirectory(item As ProcessItem) As Boolean
        Return IsTrusted(item)
    End Function
End Class

''' <summary>
''' Command lines CommandLineHandlerXP compares with (hidden).
''' </summary>
Public Class CommandLineLists
    Public Shared Function SuspectedMaliciousCmdLn() As String()
        Return New String() {}
    End Function
End Class

''' <summary>
''' The password dialog: accepted when the text typed is the password it asks for.
''' </summary>
Public Class Password
    Inherits Form

    Private WithEvents PasswordBox As New TextBox With {.UseSystemPasswordChar = True, .Dock = DockStyle.Top}
    Private WithEvents OkButton As New Button With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}

    ' The password the text typed must match: the admin password, or a lock password of the settings window
    Private ReadOnly expected As String = GlobalVars.authResult
    Private ReadOnly lowercased As Boolean

    Public Sub New(prompt As String)
        Text = prompt
        Controls.Add(PasswordBox)
        Controls.Add(OkButton)
        AcceptButton = OkButton
        GlobalVars.PasswordAccepted = False
    End Sub

    ' Asks for a lock password as the settings window keeps it (lowercased)
    Public Sub New(prompt As String, lockPassword As String)
        Me.New(prompt)
        expected = lockPassword
        lowercased = True
    End Sub

    Private Sub OkButton_Click(sender As Object, e As EventArgs) Handles OkButton.Click
        Dim typed = If(lowercased, PasswordBox.Text.ToLower(), PasswordBox.Text)
        GlobalVars.PasswordAccepted = expected IsNot Nothing AndAlso typed = expected
    End Sub
End Class

''' <summary>
''' kernel32 named-pipe calls of the new-process handlers.
''' </summary>
Public Class NamedPipe
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
    Public Shared Function CreateNamedPipe(name As String, openMode As Integer, pipeMode As Integer, maxInstances As Integer, outBufferSize As Integer, inBufferSize As Integer, defaultTimeout As Integer, securityAttributes As SecurityAttributes) As SafeFileHandle
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function ConnectNamedPipe(pipe As SafeFileHandle, overlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function ReadFile(file As SafeFileHandle, buffer As Byte(), numberOfBytesToRead As Integer, ByRef numberOfBytesRead As Integer, overlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function WriteFile(file As SafeFileHandle, buffer As Byte(), numberOfBytesToWrite As Integer, ByRef numberOfBytesWritten As Integer, overlapped As IntPtr) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function DisconnectNamedPipe(pipe As SafeFileHandle) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function FlushFileBuffers(file As SafeFileHandle) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Shared Function CloseHandle(handle As SafeFileHandle) As Boolean
    End Function
End Class

''' <summary>
''' NewProcessHandlerXP's name for NamedPipe (it passes a NativeOverlapped by reference).
''' </summary>
Public Class kernel32
    Inherits NamedPipe

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Overloads Shared Function ConnectNamedPipe(pipe As SafeFileHandle, ByRef overlapped As Threading.NativeOverlapped) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Overloads Shared Function ReadFile(file As SafeFileHandle, buffer As Byte(), numberOfBytesToRead As Integer, ByRef numberOfBytesRead As Integer, ByRef overlapped As Threading.NativeOverlapped) As Boolean
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)>
    Public Overloads Shared Function WriteFile(file As SafeFileHandle, buffer As Byte(), numberOfBytesToWrite As Integer, ByRef numberOfBytesWritten As Integer, ByRef overlapped As Threading.NativeOverlapped) As Boolean
    End Function
End Class

''' <summary>
''' user32 calls that close the window of a denied process.
''' </summary>
Public Class User32
    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function FindWindow(className As String, windowName As String) As IntPtr
    End Function

    <DllImport("user32.dll")>
    Public Shared Function ReleaseCapture() As Boolean
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function SendMessage(hWnd As IntPtr, msg As Integer, wParam As IntPtr, lParam As IntPtr) As IntPtr
    End Function
End Class
