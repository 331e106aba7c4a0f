/*
 * Defines attribute templates for the items of one outgoing package by name and AttributeDataType.
 * Each is created directly or as a token-free ICreateRequestMessage, and delete and update come
 * from IOwnedClass.
 */
using BRIRIBEX.Model.Enum;
using System;
using WSGSharp;

namespace BTSTypes
{
    public interface IOutgoingPackageItemAttributeTemplateClass : IOwnedClass<OutgoingPackageItemAttributeTemplate>
    {
        OutgoingPackageItemAttributeTemplate Create(string repositoryId,
            string name,
            AttributeDataType dataType,
            Guid outgoingPackageId,
            string authenticationToken = null);

        ICreateRequestMessage<OutgoingPackageItemAttributeTemplate> CreateRequest(string repositoryId,
            string name,
            AttributeDataType dataType,
            Guid outgoingPackageId);
    }
}
