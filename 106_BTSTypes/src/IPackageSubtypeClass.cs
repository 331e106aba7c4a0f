/*
 * Creates a package subtype from a name and a PackageType, only as a direct call with an optional
 * token.
 */
using BRIRIBEX.Model.Enum;
using WSGSharp;

namespace BTSTypes
{
    public interface IPackageSubtypeClass : IClass<PackageSubtype>
    {
        PackageSubtype Create(string repositoryId,
            string name,
            PackageType packageType,
            string authenticationToken = null);
    }
}
