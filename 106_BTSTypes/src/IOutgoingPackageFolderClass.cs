/*
 * Creates folders inside an outgoing package, either directly with an optional token or as a
 * token-free ICreateRequestMessage.
 */
using BRIRIBEX.Model.Enum;
using System;
using WSGSharp;

namespace BTSTypes
{
    public interface IOutgoingPackageFolderClass : IClass<OutgoingPackageFolder>
    {
        /// <summary>
        /// outgoingPackageId is required even when parentFolderId is omitted and passed as null.
        /// </summary>
        OutgoingPackageFolder Create(string repositoryId,
            string name,
            PackageFolderType type,
            Guid outgoingPackageId,
            Guid? parentFolderId = null,
            string authenticationToken = null);

        ICreateRequestMessage<OutgoingPackageFolder> CreateRequest(string repositoryId,
            string name,
            PackageFolderType type,
            Guid outgoingPackageId,
            Guid? parentFolderId = null);
    }
}
