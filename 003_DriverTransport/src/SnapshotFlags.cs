class SnapshotFlags
{
    public static uint SnapHeapList = 0x00000001;
    public static uint SnapProcess = 0x00000002;
    public static uint SnapThread = 0x00000004;
    public static uint SnapModule = 0x00000008;
    public static uint SnapModule32 = 0x00000010;
    public static uint SnapInherit = 0x80000000;
    public static uint SnapshotProcessFlags = SnapHeapList | SnapModule | SnapProcess | SnapThread;
}
