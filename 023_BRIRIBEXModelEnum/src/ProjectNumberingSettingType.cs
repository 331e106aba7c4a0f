/*
 * Package kinds a numbering setting applies to, numbered 1 to 5.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum ProjectNumberingSettingType : int
    {
        Transmittal = 1,
        Submittal = 2,
        OutgoingRFI = 3,
        IncomingRFI = 4,
        OutgoingCorr = 5
    }
}
