/*
 * Creates a named and typed set of package item attribute templates for a project. Only direct
 * creation is declared, with delete and update from IOwnedClass.
 */
using BRIRIBEX.Model.Enum;
using System;
using WSGSharp;

namespace BTSTypes
{
    public interface IProjectPackageItemAttributeTemplatesSetClass : IOwnedClass<ProjectPackageItemAttributeTemplatesSet>
    {
        ProjectPackageItemAttributeTemplatesSet Create(string repositoryId,
            string name,
            PackageItemAttributeTemplatesSetType type,
            Guid projectId,
            string authenticationToken = null);
    }
}
