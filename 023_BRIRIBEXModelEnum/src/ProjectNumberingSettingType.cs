namespace BRIRIBEX.Model.Enum
{
    public enum ProjectNumberingSettingType : int
    {
        Transmittal = 1,
        Submittal = 2,
        OutgoingRFI = 3,
        IncomingRFI = 4,
        OutgoingCorr = 5,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        Package = Transmittal,
    }
}
