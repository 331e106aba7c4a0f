/*
 * Source kinds 0 to 3, plus Other set apart at 21.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum FileSourceType
    {
        Internal = 0,
        BcExternal = 1,
        ProjectWiseExternal = 2,
        DocumentServiceExternal = 3,
        Other = 21
    }
}
