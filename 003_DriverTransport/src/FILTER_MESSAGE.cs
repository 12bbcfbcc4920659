using System;
using System.Text;
using System.Runtime.InteropServices;

struct MessageHeader
{
    public uint ReplyLength;
    public UInt64 MessageId; // filter supplies this
    public override string ToString()
    {
        return string.Format("MessageId:{0} Reply:{1}", ReplyLength, MessageId);
    }
}

/// <summary>
/// This structure mirrors FILTER_MESSAGE in userspace and FILTER_MESSAGE_STRUCT in drivespace.
/// </summary>
[StructLayout(LayoutKind.Sequential, Pack = 1)]
class DriverMessage
{
    public MessageHeader Header;
    public ProcessNotification Notification;
    public override string ToString()
    {
        return string.Format("{0} {1}", Header, Notification);
    }
}

[StructLayout(LayoutKind.Sequential, Pack = 1)]
struct ProcessNotification
{
    public UInt32 ProcessId; // supplies this
    public UInt32 ParentProcessId; // supplies this
    public UInt32 ImagePathLength; // in bytes excluding NULL
    [StructLayout(LayoutKind.Sequential, Size = 1024)] //Data limit thing.
    [System.Runtime.CompilerServices.UnsafeValueType]
    public struct ImagePathBuffer //[MESSAGE_BUFFER_SIZE] // filter supplies buffer
    {
        public byte Data;
    }
    public ImagePathBuffer ImagePath;
    // filter max buffer size is 1024
    public UInt32 CommandLineLength;
    [StructLayout(LayoutKind.Sequential, Size = 1024)] //Data limit thing.
    [System.Runtime.CompilerServices.UnsafeValueType]
    public struct CommandLineBuffer // [MESSAGE_BUFFER_SIZE] // filter supplies buffer
    {
        public byte Data;
    }
    public CommandLineBuffer CommandLine;
    public unsafe string GetImagePath()
    {
        byte[] buffer = null;
        fixed (byte* q = &ImagePath.Data)
            unsafe
            {
                buffer = new byte[ImagePathLength];
                Marshal.Copy(new IntPtr(q), buffer, 0, (int)ImagePathLength);
            }

        return Encoding.Unicode.GetString(buffer);
    }

    public unsafe string GetCommandLine()
    {
        byte[] buffer = null;
        fixed (byte* q = &CommandLine.Data)
            unsafe
            {
                buffer = new byte[CommandLineLength];
                Marshal.Copy(new IntPtr(q), buffer, 0, (int)CommandLineLength);
            }

        return Encoding.Unicode.GetString(buffer);
    }
}

struct ReplyHeader
{
    public int Status;
    public UInt64 MessageId; // taken from the request
}

[StructLayout(LayoutKind.Sequential, Pack = 1)]
struct ReplyBody
{
    [MarshalAs(UnmanagedType.I1)]
    public bool SafeToOpen;
}

[StructLayout(LayoutKind.Sequential, Pack = 1)]
struct ReplyMessage
{
    public ReplyHeader Header;
    public ReplyBody Body;
}
