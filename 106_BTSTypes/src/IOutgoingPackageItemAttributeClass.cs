/*
 * Creates attribute values for an outgoing package item, in string and generic forms, each either
 * performed with an optional token or built as an ICreateRequestMessage. Delete and update come
 * from IOwnedClass.
 */
using BRIRIBEX.Model.Enum;
using System;
using WSGSharp;

namespace BTSTypes
{
    public interface IOutgoingPackageItemAttributeClass : IOwnedClass<OutgoingPackageItemAttribute>
    {
        /// <summary>
        /// Unlike the folder and recipient attribute classes, this class takes no name or data type
        /// in any overload. The attribute is addressed only by packageItemAttributeTemplateId and
        /// packageItemId.
        /// </summary>
        OutgoingPackageItemAttribute Create(string repositoryId,
            string value,
            Guid packageItemAttributeTemplateId,
            Guid packageItemId,
            string authenticationToken = null);

        ICreateRequestMessage<OutgoingPackageItemAttribute> CreateRequest(string repositoryId,
            string value,
            Guid packageItemAttributeTemplateId,
            Guid packageItemId);

        OutgoingPackageItemAttribute Create<T>(string repositoryId,
            T value,
            Guid packageItemAttributeTemplateId,
            Guid packageItemId,
            string authenticationToken = null);

        ICreateRequestMessage<OutgoingPackageItemAttribute> CreateRequest<T>(string repositoryId,
            T value,
            Guid packageItemAttributeTemplateId,
            Guid packageItemId);
    }
}
