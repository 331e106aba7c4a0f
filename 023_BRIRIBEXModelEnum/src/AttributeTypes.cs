/*
 * Holds a single string constant whose text equals its own member name.
 */
namespace BRIRIBEX.Model.Enum
{
    public static class AttributeTypes
    {
        public const string FileSystemAttribute = "FileSystemAttribute";
    }
}
