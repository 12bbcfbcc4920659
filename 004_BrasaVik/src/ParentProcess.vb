Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

Public Class ParentProcess
    ''' <summary>
    ''' A utility class to determine a process parent.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure ParentProcessUtilities
        Friend Reserved1 As IntPtr
        Friend Reserved2 As IntPtr
        Friend Reserved3 As IntPtr
        Friend Reserved4 As IntPtr
        Friend Reserved5 As IntPtr
        Friend InheritedFromUniqueProcessId As IntPtr

        ''' <summary>
        ''' Gets the parent process of the current process.
        ''' </summary>
        ''' <returns>An instance of the Process class.</returns>
        <EnvironmentPermission(SecurityAction.Demand, Unrestricted:=True)> _
        Public Shared Function GetParentProcess() As Process
            Return GetParentProcess(Process.GetCurrentProcess().Handle)
        End Function

        ''' <summary>
        ''' Gets the parent process of specified process.
        ''' </summary>
        ''' <param name="id">The process id.</param>
        ''' <returns>An instance of the Process class.</returns>
        <EnvironmentPermission(SecurityAction.Demand, Unrestricted:=True)> _
        Public Shared Function GetParentProcess(ByVal id As Integer) As Process
            Using proc As Process = Process.GetProcessById(id)
                Return GetParentProcess(proc.Handle)
            End Using
        End Function

        ''' <summary>
        ''' Gets the parent process of a specified process.
        ''' </summary>
        ''' <param name="handle">The process handle.</param>
        ''' <returns>An instance of the Process class.</returns>
        <EnvironmentPermission(SecurityAction.Demand, Unrestricted:=True)> _
        Public Shared Function GetParentProcess(ByVal handle As IntPtr) As Process
            Dim parent As Process
            Dim returnLength As Integer
            Dim pbi As New ParentProcessUtilities()

            Dim status As Integer = NativeMethods.NtQueryInformationProcess(handle, 0, pbi, Marshal.SizeOf(pbi), returnLength)

            If status <> 0 Then
                Throw New Win32Exception(status)
            End If

            Try
                parent = Process.GetProcessById(pbi.InheritedFromUniqueProcessId.ToInt32())
            Catch ex As ArgumentException
                parent = Nothing
            End Try

            Return parent
        End Function
    End Structure

    ''' <summary>
    ''' Gets a process information.
    ''' </summary>
    <ComVisible(True)>
    Friend Class NativeMethods
        <DllImport("ntdll.dll")>
        Friend Shared Function NtQueryInformationProcess(ByVal processHandle As IntPtr, ByVal processInformationClass As Integer, ByRef processInformation As ParentProcessUtilities,
                                                         ByVal processInformationLength As Integer, ByRef returnLength As Integer) As Integer
        End Function
    End Class
End Class
