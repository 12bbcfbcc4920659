' Starts a command line as a new process whose token carries the low mandatory integrity label.
' The current process token is opened, duplicated as a primary token, given a low-integrity SID
' through SetTokenInformation, and passed to CreateProcessAsUser. Each failed call throws a
' Win32Exception built from the last Win32 error. The Finally block releases each token, SID,
' buffer and handle obtained so far, whichever step failed.
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

Public Class Sandbox
    ''' <summary>
    ''' Creates a process that runs with a low integrity level.
    ''' </summary>
    ''' <param name="commandLine">The command line.</param>
    <EnvironmentPermission(SecurityAction.Demand, Unrestricted:=True)> _
    Public Shared Sub CreateLowIntegrityProcess(ByVal commandLine As String)

        ' Rights requested on the current token: duplicate it, query it, adjust its defaults, and
        ' assign it as the primary token of a new process.
        Const TOKEN_ASSIGN_PRIMARY As UInteger = &H1UI
        Const TOKEN_DUPLICATE As UInteger = &H2UI
        Const TOKEN_QUERY As UInteger = &H8UI
        Const TOKEN_ADJUST_DEFAULT As UInteger = &H80UI
        Const SECURITY_MANDATORY_LOW_RID As Integer = &H1000
        Const SE_GROUP_INTEGRITY As UInteger = &H20UI

        Dim hToken As SafeTokenHandle = Nothing
        Dim hNewToken As SafeTokenHandle = Nothing
        Dim pIntegritySid As IntPtr = IntPtr.Zero
        Dim cbTokenInfo As Integer = 0
        Dim pTokenInfo As IntPtr = IntPtr.Zero
        Dim startupInfo As New STARTUPINFO()
        Dim tokenMandatoryLabel As TOKEN_MANDATORY_LABEL
        Dim procInfo As New PROCESS_INFORMATION()

        Try
            If Not Win32Native.NativeMethods.OpenProcessToken(Process.GetCurrentProcess().Handle, TOKEN_DUPLICATE Or TOKEN_ADJUST_DEFAULT Or TOKEN_QUERY Or TOKEN_ASSIGN_PRIMARY, hToken) Then
                Throw New Win32Exception()
            End If

            ' Desired access 0 gives the duplicate the same access as hToken; CreateProcessAsUser
            ' accepts only a primary token, hence TokenPrimary.
            If Not Win32Native.NativeMethods.DuplicateTokenEx(hToken, 0UI, IntPtr.Zero, SECURITY_IMPERSONATION_LEVEL.SecurityImpersonation, TOKEN_TYPE.TokenPrimary, hNewToken) Then
                Throw New Win32Exception()
            End If

            ' Builds the SID S-1-16-4096 (mandatory label authority, one sub-authority of &H1000 =
            ' 4096); it is allocated by Windows and must be released with FreeSid, which Finally
            ' does.
            If Not Win32Native.NativeMethods.AllocateAndInitializeSid(Win32Native.SecurityMandatoryLabelAuthority, 1, SECURITY_MANDATORY_LOW_RID, 0, 0, 0, 0, 0, 0, 0, pIntegritySid) Then
                Throw New Win32Exception()
            End If

            tokenMandatoryLabel.Label.Attributes = SE_GROUP_INTEGRITY
            tokenMandatoryLabel.Label.Sid = pIntegritySid
            ' SetTokenInformation takes a raw buffer, so the label is marshalled into unmanaged
            ' memory; the length passed adds the SID's length to the structure size.
            cbTokenInfo = Marshal.SizeOf(tokenMandatoryLabel)
            pTokenInfo = Marshal.AllocHGlobal(cbTokenInfo)
            Marshal.StructureToPtr(tokenMandatoryLabel, pTokenInfo, False)
            If Not Win32Native.NativeMethods.SetTokenInformation(hNewToken, TOKEN_INFORMATION_CLASS.TokenIntegrityLevel, pTokenInfo, cbTokenInfo + Win32Native.NativeMethods.GetLengthSid(pIntegritySid)) Then
                Throw New Win32Exception()
            End If

            ' cb must hold the STARTUPINFO size, or CreateProcessAsUser rejects the structure.
            startupInfo.cb = Marshal.SizeOf(startupInfo)

            ' With no application name, Windows takes the executable from the start of
            ' commandLine; no handles are inherited, no creation flags are set, and the caller's
            ' environment and directory are used. The method does not wait for the child.
            If Not Win32Native.NativeMethods.CreateProcessAsUser(hNewToken, Nothing, commandLine, IntPtr.Zero, IntPtr.Zero, False, 0UI, IntPtr.Zero, Nothing, startupInfo, procInfo) Then
                Throw New Win32Exception()
            End If
        Finally
            ' Each resource is checked before release, so a failure at any step frees only what
            ' was obtained; closing the process and thread handles leaves the child running.
            If hToken IsNot Nothing Then
                hToken.Close()
                hToken = Nothing
            End If
            If hNewToken IsNot Nothing Then
                hNewToken.Close()
                hNewToken = Nothing
            End If
            If pIntegritySid <> IntPtr.Zero Then
                Win32Native.NativeMethods.FreeSid(pIntegritySid)
                pIntegritySid = IntPtr.Zero
            End If
            If pTokenInfo <> IntPtr.Zero Then
                Marshal.FreeHGlobal(pTokenInfo)
                pTokenInfo = IntPtr.Zero
                cbTokenInfo = 0
            End If
            If procInfo.hProcess <> IntPtr.Zero Then
                Win32Native.NativeMethods.CloseHandle(procInfo.hProcess)
                procInfo.hProcess = IntPtr.Zero
            End If
            If procInfo.hThread <> IntPtr.Zero Then
                Win32Native.NativeMethods.CloseHandle(procInfo.hThread)
                procInfo.hThread = IntPtr.Zero
            End If
        End Try
    End Sub
End Class
