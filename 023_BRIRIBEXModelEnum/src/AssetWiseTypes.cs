/*
 * Holds one string constant, which callers compile in as a literal.
 */
namespace BRIRIBEX.Model.Enum
{
    public static class AssetWiseTypes
    {
        public const string AssetWiseStorage = "EB_STORAGE";
    }
}
