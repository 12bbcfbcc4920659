class SnapshotFlags
{
    public static uint BitOne = 0x00000001;
    public static uint BitTwo = 0x00000002;
    public static uint BitFour = 0x00000004;
    public static uint BitEight = 0x00000008;
    public static uint BitSixteen = 0x00000010;
    public static uint HighBit = 0x80000000;
    public static uint SnapshotProcessFlags = BitOne | BitEight | BitTwo | BitFour;
}
