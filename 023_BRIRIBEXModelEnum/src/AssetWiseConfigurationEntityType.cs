namespace BRIRIBEX.Model.Enum
{
    public enum AssetWiseConfigurationEntityType
    {
        Unknown = 0,
        Project = 1,
        IncomingRfi = 2,
        OutgoingRfi = 3,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        IncomingPackage = IncomingRfi,
        OutgoingPackage = OutgoingRfi,
    }
}
