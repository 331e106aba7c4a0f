/*
 * Adds to the create-get-delete contract for IncomingPackageItemResponseFile a create that links a
 * response id with a file id, plus an optional externalId.
 */
using BRIRIBEX.Model;
using BRIRIBEX.Model.Enum;
using System;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    public interface IIncomingPackageItemResponseFileClass : ICreateGetDeleteClass<IncomingPackageItemResponseFile>
    {
        IncomingPackageItemResponseFile Create(string repositoryId, Guid incomingPackageResponseId, Guid fileId, string externalId = null, string authenticationToken = null);
        /// <summary>
        /// Takes the same ids, but returns a request message instead of the record and takes no
        /// token.
        /// </summary>
        ICreateRequestMessage<IncomingPackageItemResponseFile> CreateRequest(string repositoryId, Guid incomingPackageResponseId, Guid fileId, string externalId = null);
    }
}
