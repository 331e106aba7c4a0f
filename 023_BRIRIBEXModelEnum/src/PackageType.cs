namespace BRIRIBEX.Model.Enum
{
    public enum PackageType : int
    {
        Transmittal = 1,
        RFI = 2,
        Correspondence = 3
    }
}
