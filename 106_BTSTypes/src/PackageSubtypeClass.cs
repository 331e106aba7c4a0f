/*
 * Typed WSGSharp class for PackageSubtype that adds Create, which builds a subtype from a name and
 * a PackageType and sends it through the inherited Create.
 */
using WSGSharp;
using BRIRIBEX.Model.Enum;
using System.Linq.Expressions;

namespace BTSTypes
{
    public class PackageSubtypeClass : Class<PackageSubtype>, IPackageSubtypeClass
    {
        public PackageSubtypeClass(Client client, string className) : base(client, className)
        {
        }

        public PackageSubtype Create(string repositoryId, string name, PackageType packageType, string authenticationToken = null)
        {
            // Only Name and PackageType are listed, so ProjectId and the default due days keep
            // their default values in this object.
            return Create(repositoryId, new PackageSubtype { Name = name, PackageType = packageType }, x => new { x.Name, x.PackageType }, authenticationToken);
        }
    }
}
