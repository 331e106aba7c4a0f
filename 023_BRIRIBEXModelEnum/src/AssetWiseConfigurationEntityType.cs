/*
 * Entity kinds are numbered 0 to 3, with Unknown as the zero default.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum AssetWiseConfigurationEntityType
    {
        Unknown = 0,
        Project = 1,
        IncomingRfi = 2,
        OutgoingRfi = 3
    }
}
