/*
 * Creates, reads and deletes item response file links through CreateGetDeleteClass. Two helpers
 * build the new link entity from bare ids before passing it to the base create calls.
 */
using System;
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    public class IncomingPackageItemResponseFileClass : CreateGetDeleteClass<IncomingPackageItemResponseFile>,
        IIncomingPackageItemResponseFileClass
    {
        public IncomingPackageItemResponseFileClass(Client client, string className) : base(client, className)
        {
        }

        /// <summary>
        /// Builds stub Response and File objects that hold only their Id, plus the optional
        /// ExternalId. The selector x =&gt; new {x.Response, x.File, x.ExternalId} names these
        /// three members for the base Create. authenticationToken is passed through unchanged,
        /// including when it is null.
        /// </summary>
        public IncomingPackageItemResponseFile Create(string repositoryId, Guid incomingPackageResponseId, Guid fileId, string externalId = null, string authenticationToken = null)
        {
            return this.Create(
                repositoryId,
                new IncomingPackageItemResponseFile()
                {
                    Response = new IncomingPackageItemResponse() {Id = incomingPackageResponseId},
                    File = new File() {Id = fileId},
                    ExternalId = externalId
                },
                x => new {x.Response, x.File, x.ExternalId},
                authenticationToken);
        }

        /// <summary>
        /// Uses the same stub entity and member selector as Create, but returns the
        /// ICreateRequestMessage from the base CreateRequest rather than a created entity, and
        /// takes no token.
        /// </summary>
        public ICreateRequestMessage<IncomingPackageItemResponseFile> CreateRequest(string repositoryId, Guid incomingPackageResponseId, Guid fileId, string externalId = null)
        {
            return this.CreateRequest(
                repositoryId,
                new IncomingPackageItemResponseFile()
                {
                    Response = new IncomingPackageItemResponse() {Id = incomingPackageResponseId},
                    File = new File() {Id = fileId},
                    ExternalId = externalId
                },
                x => new {x.Response, x.File, x.ExternalId});
        }
    }
}
