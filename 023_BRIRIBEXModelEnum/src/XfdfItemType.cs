/*
 * Kinds of XFDF item; NotSet (0) is what an unassigned value reads as.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum XfdfItemType : int
    {
        NotSet = 0,
        IncomingPackageItem = 1,
        OutgoingPackageItem = 2,
        Packages = 3,
        Common = 4
    }
}
