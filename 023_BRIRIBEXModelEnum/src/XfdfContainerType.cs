/*
 * Kinds of XFDF container; NotSet (0) is the enum default.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum XfdfContainerType : int
    {
        NotSet = 0,
        Transmittal = 1,
        Submittal = 2,
        ProjectCorrespondence = 3,
        PackagesList = 4
    }
}
