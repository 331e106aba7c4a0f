namespace BRIRIBEX.Model.Enum
{
    public enum PackageType : int
    {
        Transmittal = 1,
        RFI = 2,
        Correspondence = 3,
        // Members callers name that no first-commit member is, each with a value of its own
        DocumentRequest = 5
    }
}
