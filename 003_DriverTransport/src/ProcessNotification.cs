using System;
using System.Runtime.InteropServices;
using System.Text;

[StructLayout(LayoutKind.Sequential, Pack = 1)]
struct ProcessNotification
{
    public uint ProcessId;
    public uint ParentProcessId;

    public uint ImagePathLength;
    public unsafe fixed byte ImagePathBuffer[1024];

    public uint CommandLineLength;
    public unsafe fixed byte CommandLineBuffer[1024];

    public unsafe string GetImagePath()
    {
        byte[] pathBytes = null;
        fixed (byte* pBuffer = this.ImagePathBuffer) {
            pathBytes = new byte[ImagePathLength];
            Marshal.Copy(new IntPtr(pBuffer), pathBytes, 0, (int)ImagePathLength);
        }
        return Encoding.Unicode.GetString(pathBytes);
    }

    public unsafe string GetCommandLine()
    {
        byte[] CmdLineBytes = null;
        fixed (byte* pBuffer = this.CommandLineBuffer)
        {
            CmdLineBytes = new byte[CommandLineLength];
            Marshal.Copy(new IntPtr(pBuffer), CmdLineBytes, 0, (int)CommandLineLength);
        }
        return Encoding.Unicode.GetString(CmdLineBytes);
    }
};
