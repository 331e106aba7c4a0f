/*
 * Kinds of XFDF object; NotSet at zero is the default value of an unassigned field.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum XfdfObjectType
    {
        NotSet = 0,
        IncomingPackageItem = 1
    }
}
