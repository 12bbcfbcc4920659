' Reads the IPv4 TCP connection table through the native GetExtendedTcpTable call and returns its
' rows as a list. The function is called first with no buffer to learn the byte size needed, then
' into an unmanaged buffer of that size. The leading count and the rows that follow it are copied
' into managed structures, and then the buffer is freed.
Imports System.Security.Permissions
Imports System.Runtime.InteropServices

Public Class TCPConnections
    ''' <summary>
    ''' The structure uses sequential layout to match one native row of 24 bytes: six 4-byte slots,
    ''' with each group of four port bytes filling one slot.
    ''' </summary>
    Public Structure MIB_TCPROW_OWNER_PID
        Public state As UInteger
        Public localAddress As UInteger
        Public LocalPort1 As Byte
        Public LocalPort2 As Byte
        Public LocalPort3 As Byte
        Public LocalPort4 As Byte
        Public RemoteAddress As UInteger
        Public remotePort1 As Byte
        Public remotePort2 As Byte
        Public remotePort3 As Byte
        Public remotePort4 As Byte
        Public PID As Integer
    End Structure

    ''' <summary>
    ''' Only NumberOfEntries is read from this structure, because Table covers just the first row;
    ''' the rows are copied by offset instead.
    ''' </summary>
    Public Structure MIB_TCPTABLE_OWNER_PID
        Public NumberOfEntries As Integer
        Public Table As MIB_TCPROW_OWNER_PID
    End Structure

    <ComVisible(True)> _
    Friend Class NativeMethods
        <DllImport("iphlpapi.dll", EntryPoint:="GetExtendedTcpTable", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Public Shared Function GetExtendedTcpTable(ByVal pTCPTable As IntPtr, ByRef OutLen As Integer, ByVal Sort As Boolean, ByVal IpVersion As Integer, _
            ByVal TCPTableClass As Integer, ByVal Reserved As Integer) As Integer
        End Function
    End Class

    <EnvironmentPermission(SecurityAction.Demand, Unrestricted:=True)> _
    Public Function GetAllConnections() As List(Of MIB_TCPROW_OWNER_PID)
        Dim TCPConnections As List(Of MIB_TCPROW_OWNER_PID)
        Dim reg As MIB_TCPROW_OWNER_PID, regObjPtr As IntPtr
        Dim size As Integer = 0

        ' Passing IntPtr.Zero makes this call only fill in size, and its result is not checked.
        Dim result As Integer = NativeMethods.GetExtendedTcpTable(IntPtr.Zero, size, True, Net.Sockets.AddressFamily.InterNetwork, 5, 0)
        Dim buffTable As IntPtr = Marshal.AllocHGlobal(size)

        result = NativeMethods.GetExtendedTcpTable(buffTable, size, True, Net.Sockets.AddressFamily.InterNetwork, 5, 0)
        ' If the second call fails, for example because the table grew after sizing, the buffer is
        ' freed and Nothing is returned, so callers must handle Nothing.
        If result <> 0 Then
            Marshal.FreeHGlobal(buffTable)
            Return Nothing
        End If

        Dim MIBTable As MIB_TCPTABLE_OWNER_PID = DirectCast(Marshal.PtrToStructure(buffTable, GetType(MIB_TCPTABLE_OWNER_PID)), MIB_TCPTABLE_OWNER_PID)

        ' Rows follow the 4-byte count: with the buffer at address 1000, row 0 is at 1004 and, at
        ' 24 bytes per row, row 1 is at 1028.
        regObjPtr = New IntPtr(buffTable.ToInt64() + Marshal.SizeOf(MIBTable.NumberOfEntries))

        TCPConnections = New List(Of MIB_TCPROW_OWNER_PID)()

        For i As Integer = 0 To MIBTable.NumberOfEntries - 1
            reg = DirectCast(Marshal.PtrToStructure(regObjPtr, GetType(MIB_TCPROW_OWNER_PID)), MIB_TCPROW_OWNER_PID)
            TCPConnections.Add(reg)
            regObjPtr = New IntPtr(regObjPtr.ToInt64() + Marshal.SizeOf(reg))
        Next i

        Marshal.FreeHGlobal(buffTable)

        Return TCPConnections
    End Function

End Class
