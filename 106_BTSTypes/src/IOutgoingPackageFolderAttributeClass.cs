/*
 * Creates attributes on an outgoing package folder, either from a string value with an explicit
 * AttributeDataType or from a generic value with no data type argument. Delete and update come
 * from IOwnedClass.
 */
using BRIRIBEX.Model.Enum;
using System;
using WSGSharp;

namespace BTSTypes
{
    public interface IOutgoingPackageFolderAttributeClass : IOwnedClass<OutgoingPackageFolderAttribute>
    {
        OutgoingPackageFolderAttribute Create(string repositoryId,
            string name,
            AttributeDataType dataType,
            string value,
            Guid outgoingPackageFolderId,
            string authenticationToken = null);

        OutgoingPackageFolderAttribute Create<T>(string repositoryId,
            string name,
            T value,
            Guid outgoingPackageFolderId,
            string authenticationToken = null);
    }
}
