namespace BRIRIBEX.Model.Enum
{
    public enum AssetWiseConfigurationEntityType
    {
        Unknown = 0,
        Project = 1,
        IncomingRfi = 2,
        OutgoingRfi = 3,
        // Members callers name that no first-commit member is, each with a value of its own
        IncomingPackage = 4,
        OutgoingPackage = 5
    }
}
