namespace BRIRIBEX.Model.Enum
{
    public enum PackageType : int
    {
        Transmittal = 1,
        RFI = 2,
        Correspondence = 3,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        TransmittalPackage = Transmittal,
        RfiPackage = RFI,
        CorrespondencePackage = Correspondence,
        Incoming = 4,
        DocumentRequest = 5,
    }
}
