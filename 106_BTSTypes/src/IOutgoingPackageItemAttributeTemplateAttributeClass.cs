/*
 * Creates attribute values on outgoing package item attribute templates through a string overload,
 * a generic overload and a request builder. Delete and update come from IOwnedClass.
 */
using BRIRIBEX.Model.Enum;
using System;
using WSGSharp;

namespace BTSTypes
{
    public interface IOutgoingPackageItemAttributeTemplateAttributeClass : IOwnedClass<OutgoingPackageItemAttributeTemplateAttribute>
    {
        /// <summary>
        /// This overload addresses the target by templateId, setId and projectId.
        /// </summary>
        OutgoingPackageItemAttributeTemplateAttribute Create(string repositoryId,
            string name,
            AttributeDataType dataType,
            string value,
            Guid templateId,
            Guid setId,
            Guid projectId,
            string authenticationToken = null);

        /// <summary>
        /// The request builder, like the generic Create, takes templateId with outgoingPackageId
        /// instead of setId and projectId, so the creation paths are addressed by different ids.
        /// </summary>
        ICreateRequestMessage<OutgoingPackageItemAttributeTemplateAttribute> CreateRequest(string repositoryId,
            string name,
            AttributeDataType dataType,
            string value,
            Guid templateId,
            Guid outgoingPackageId);

        OutgoingPackageItemAttributeTemplateAttribute Create<T>(string repositoryId,
            string name,
            T value,
            Guid templateId,
            Guid outgoingPackageId,
            string authenticationToken = null);
    }
}
