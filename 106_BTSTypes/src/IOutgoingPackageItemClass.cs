/*
 * Places a file into an outgoing package as an item, either under a folder or at the package root.
 * Each placement is available as a direct call returning the item or as a request message.
 */
using BRIRIBEX.Model.Enum;
using System;
using WSGSharp;

namespace BTSTypes
{
    public interface IOutgoingPackageItemClass : IClass<OutgoingPackageItem>
    {
        /// <summary>
        /// In the folder form, outgoingPackageFolderId is the only container id, so no package id
        /// is passed.
        /// </summary>
        OutgoingPackageItem Create(string repositoryId,
            PackageItemType type,
            Guid fileId,
            Guid outgoingPackageFolderId,
            string externalId = null,
            string authenticationToken = null);

        /// <summary>
        /// In the root form, the package id takes the place of the folder id; externalId stays
        /// optional in every form.
        /// </summary>
        OutgoingPackageItem CreateInRoot(string repositoryId,
            PackageItemType type,
            Guid fileId,
            Guid outgoingPackageId,
            string externalId = null,
            string authenticationToken = null);

        ICreateRequestMessage<OutgoingPackageItem> CreateRequest(string repositoryId,
            PackageItemType type,
            Guid fileId,
            Guid outgoingPackageFolderId,
            string externalId = null);

        ICreateRequestMessage<OutgoingPackageItem> CreateInRootRequest(string repositoryId,
            PackageItemType type,
            Guid fileId,
            Guid packageId,
            string externalId = null);
    }
}
