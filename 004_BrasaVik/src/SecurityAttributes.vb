Imports System.Security
Imports System.Security.AccessControl
Imports System.Security.Permissions
Imports System.Runtime.InteropServices

<StructLayout(LayoutKind.Sequential)> _
Public NotInheritable Class SecurityAttributes
    Implements IDisposable
    ''' <summary>
    ''' Specifies the size, in bytes, of this structure.
    ''' </summary>
    Public nLength As Integer

    ''' <summary>
    ''' Pointer to a SECURITY_DESCRIPTOR structure that controls 
    ''' access to the object. If NULL, the object is assigned the
    ''' default security descriptor associated with the access token 
    ''' of the calling process.
    ''' </summary>
    Friend lpSecurityDescriptor As IntPtr

    ''' <summary>
    ''' Specifies whether or not the returned handle is inherited when a new process is created.
    ''' </summary>
    Public bInheritHandle As Integer

    ''' <summary>
    ''' Creates a default SecurityAttributes object: the default security descriptor, a handle that is not inherited
    ''' </summary>
    ''' <returns>SecurityAttributes object.</returns>
    Public Shared Function Create() As SecurityAttributes
        Return New SecurityAttributes() With {.nLength = Marshal.SizeOf(GetType(SecurityAttributes))}
    End Function

    ''' <summary>
    ''' Creates a SecurityAttributes object from a RawSecurityDescriptor object.
    ''' </summary>
    ''' <param name="descriptor">The RawSecurityDescriptor object.</param>
    ''' <returns>A SecurityAttributes object.</returns>
    <EnvironmentPermission(SecurityAction.Demand, Unrestricted:=True)> _
    Public Shared Function Create(descriptor As RawSecurityDescriptor) As SecurityAttributes
        Dim attributes As New SecurityAttributes()
        attributes.nLength = Marshal.SizeOf(GetType(SecurityAttributes))
        attributes.bInheritHandle = 1
        Dim descriptorBytes(descriptor.BinaryLength - 1) As Byte
        descriptor.GetBinaryForm(descriptorBytes, 0)

        attributes.lpSecurityDescriptor = Marshal.AllocHGlobal(descriptorBytes.Length)
        Marshal.Copy(descriptorBytes, 0, attributes.lpSecurityDescriptor, descriptorBytes.Length)

        Return attributes
    End Function

    ''' <summary>
    ''' Destructor.
    ''' </summary>
    <EnvironmentPermission(SecurityAction.Demand, Unrestricted:=True)> _
    Public Sub Dispose() Implements IDisposable.Dispose
        SyncLock Me
            If lpSecurityDescriptor.Equals(IntPtr.Zero) Then Return

            Marshal.FreeHGlobal(lpSecurityDescriptor)
            lpSecurityDescriptor = IntPtr.Zero
        End SyncLock
    End Sub

    ''' <summary>
    ''' Finalizer.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Try
            Dispose()
        Finally
            MyBase.Finalize()
        End Try
    End Sub
End Class
