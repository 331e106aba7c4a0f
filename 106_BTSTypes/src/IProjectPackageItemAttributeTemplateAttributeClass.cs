/*
 * Creates attribute values on project-level package item attribute templates through a string
 * overload, a generic overload and a request builder. Delete and update come from IOwnedClass.
 */
using BRIRIBEX.Model.Enum;
using System;
using WSGSharp;

namespace BTSTypes
{
    public interface IProjectPackageItemAttributeTemplateAttributeClass : IOwnedClass<ProjectPackageItemAttributeTemplateAttribute>
    {
        /// <summary>
        /// All three creation paths address the target the same way, by templateId, setId and
        /// projectId.
        /// </summary>
        ProjectPackageItemAttributeTemplateAttribute Create(string repositoryId,
            string name,
            AttributeDataType dataType,
            string value,
            Guid templateId,
            Guid setId,
            Guid projectId,
            string authenticationToken = null);

        ICreateRequestMessage<ProjectPackageItemAttributeTemplateAttribute> CreateRequest(string repositoryId,
            string name,
            AttributeDataType dataType,
            string value,
            Guid templateId,
            Guid setId,
            Guid projectId);

        /// <summary>
        /// The generic overload drops dataType, so the caller supplies only the value.
        /// </summary>
        ProjectPackageItemAttributeTemplateAttribute Create<T>(string repositoryId,
            string name,
            T value,
            Guid templateId,
            Guid setId,
            Guid projectId,
            string authenticationToken = null);
    }
}
