/*
 * Three access levels numbered 0 to 2, with NotConfidential as the default.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum ConfidentialPackageAccess
    {
        NotConfidential = 0,
        ConfidentialAccessible,
        ConfidentialNotAccessible
    }
}
