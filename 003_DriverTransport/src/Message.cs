using System.Runtime.InteropServices;

internal struct MessageHeader
{
    public uint ReplyLength;
    public ulong MessageId;

    public override string ToString()
    {
        return string.Format("[MessageId = {0}, ThreadId = {1}]", ReplyLength, MessageId);
    }
};

[StructLayout(LayoutKind.Sequential, Pack = 1)]
class DriverMessage
{
    public MessageHeader Header;
    public ProcessNotification Data;

    public override string ToString()
    {
        return string.Format("[MessagehHeader = {0}, Info = {1}]", Header, Data);
    }
};

struct ReplyHeader
{
    public int Status;
    public ulong MessageId;
};

[StructLayout(LayoutKind.Sequential, Pack = 1)]
struct ReplyMessage
{
    public ReplyHeader Header;
    
    public ReplyBody Body;
};

[StructLayout(LayoutKind.Sequential, Pack = 1)]
struct ReplyBody
{
    [MarshalAs(UnmanagedType.I1)]
    public bool SafeToOpen;
};
