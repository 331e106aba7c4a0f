/*
 * Creates a named templates set of a given PackageItemAttributeTemplatesSetType under a package
 * subtype. Only direct creation is declared beside IOwnedClass's delete and update.
 */
using BRIRIBEX.Model.Enum;
using System;
using WSGSharp;

namespace BTSTypes
{
    public interface IPackageSubtypeTemplatesSetClass : IOwnedClass<PackageSubtypeTemplatesSet>
    {
        PackageSubtypeTemplatesSet Create(string repositoryId,
            string name,
            PackageItemAttributeTemplatesSetType type,
            Guid subtypeId,
            string authenticationToken = null);
    }
}
