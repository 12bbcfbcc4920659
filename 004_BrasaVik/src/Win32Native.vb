Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles

''' <summary>
''' advapi32/kernel32 token and process calls of Sandbox.CreateLowIntegrityProcess.
''' </summary>
Public NotInheritable Class Win32Native
    Public Shared SecurityMandatoryLabelAuthority As New SID_IDENTIFIER_AUTHORITY With {.Value = New Byte() {0, 0, 0, 0, 0, 16}}

    Public NotInheritable Class NativeMethods
        <DllImport("advapi32.dll", SetLastError:=True)>
        Public Shared Function OpenProcessToken(processHandle As IntPtr, desiredAccess As UInteger, <Out> ByRef tokenHandle As SafeTokenHandle) As Boolean
        End Function

        <DllImport("advapi32.dll", SetLastError:=True)>
        Public Shared Function DuplicateTokenEx(existingToken As SafeTokenHandle, desiredAccess As UInteger, tokenAttributes As IntPtr, impersonationLevel As SECURITY_IMPERSONATION_LEVEL, tokenType As TOKEN_TYPE, <Out> ByRef newToken As SafeTokenHandle) As Boolean
        End Function

        <DllImport("advapi32.dll", SetLastError:=True)>
        Public Shared Function AllocateAndInitializeSid(ByRef identifierAuthority As SID_IDENTIFIER_AUTHORITY, subAuthorityCount As Byte, subAuthority0 As Integer, subAuthority1 As Integer, subAuthority2 As Integer, subAuthority3 As Integer, subAuthority4 As Integer, subAuthority5 As Integer, subAuthority6 As Integer, subAuthority7 As Integer, ByRef sid As IntPtr) As Boolean
        End Function

        <DllImport("advapi32.dll", SetLastError:=True)>
        Public Shared Function SetTokenInformation(tokenHandle As SafeTokenHandle, tokenInformationClass As TOKEN_INFORMATION_CLASS, tokenInformation As IntPtr, tokenInformationLength As Integer) As Boolean
        End Function

        <DllImport("advapi32.dll")>
        Public Shared Function GetLengthSid(sid As IntPtr) As Integer
        End Function

        <DllImport("advapi32.dll")>
        Public Shared Function FreeSid(sid As IntPtr) As IntPtr
        End Function

        <DllImport("advapi32.dll", SetLastError:=True, CharSet:=CharSet.Unicode)>
        Public Shared Function CreateProcessAsUser(token As SafeTokenHandle, applicationName As String, commandLine As String, processAttributes As IntPtr, threadAttributes As IntPtr, inheritHandles As Boolean, creationFlags As UInteger, environment As IntPtr, currentDirectory As String, ByRef startupInfo As STARTUPINFO, ByRef processInformation As PROCESS_INFORMATION) As Boolean
        End Function

        <DllImport("kernel32.dll", SetLastError:=True)>
        Public Shared Function CloseHandle(handle As IntPtr) As Boolean
        End Function
    End Class
End Class

Public NotInheritable Class SafeTokenHandle
    Inherits SafeHandleZeroOrMinusOneIsInvalid

    Private Sub New()
        MyBase.New(True)
    End Sub

    Protected Overrides Function ReleaseHandle() As Boolean
        Return Win32Native.NativeMethods.CloseHandle(handle)
    End Function
End Class

<StructLayout(LayoutKind.Sequential)>
Public Structure SID_IDENTIFIER_AUTHORITY
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)> Public Value As Byte()
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Structure SID_AND_ATTRIBUTES
    Public Sid As IntPtr
    Public Attributes As UInteger
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Structure TOKEN_MANDATORY_LABEL
    Public Label As SID_AND_ATTRIBUTES
End Structure

<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
Public Structure STARTUPINFO
    Public cb As Integer
    Public lpReserved, lpDesktop, lpTitle As String
    Public dwX, dwY, dwXSize, dwYSize, dwXCountChars, dwYCountChars, dwFillAttribute, dwFlags As Integer
    Public wShowWindow, cbReserved2 As Short
    Public lpReserved2, hStdInput, hStdOutput, hStdError As IntPtr
End Structure

<StructLayout(LayoutKind.Sequential)>
Public Structure PROCESS_INFORMATION
    Public hProcess, hThread As IntPtr
    Public dwProcessId, dwThreadId As Integer
End Structure

Public Enum SECURITY_IMPERSONATION_LEVEL
    SecurityAnonymous
    SecurityIdentification
    SecurityImpersonation
    SecurityDelegation
End Enum

Public Enum TOKEN_TYPE
    TokenPrimary = 1
    TokenImpersonation
End Enum

Public Enum TOKEN_INFORMATION_CLASS
    TokenIntegrityLevel = 25
End Enum
