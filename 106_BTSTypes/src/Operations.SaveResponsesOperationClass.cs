/*
 * Sends the save-responses operation for one incoming package through the injected client, in
 * blocking and asynchronous forms. Each public overload wraps the package id in an IncomingPackage
 * that carries only that id and puts it, with the four change collections, into a
 * SaveResponsesOperationRequest. A private overload then gives the client the request and a
 * projection naming the fields to send. The blocking path calls Create and the asynchronous path
 * calls AsyncOperationExecuteAsync. Both use the same projection, so a field added to the request
 * must be added to both.
 */
using System;
using System.Linq.Expressions;
using System.Threading;
using System.Threading.Tasks;
using WSGSharp;

namespace BTSTypes
{
    // ReSharper disable once InconsistentNaming
    public partial class Operations : IOperations
    {
        /// <summary>
        /// Class SaveResponsesOperationClass.
        /// </summary>
        public sealed class SaveResponsesOperationClass : ISaveResponsesOperationClass
        {
            /// <summary>
            /// The client is supplied at construction and used for every call; the class holds no
            /// other state.
            /// </summary>
            private readonly Client m_client;

            public SaveResponsesOperationClass(Client client)
            {
                m_client = client;
            }

            public void Execute(string repositoryId, Guid packageId, System.Collections.Generic.ICollection<ResponseChangeSet> added = null, System.Collections.Generic.ICollection<ResponseChangeSet> removed = null, System.Collections.Generic.ICollection<ResponseChangeSet> modified = null, System.Collections.Generic.ICollection<ForwardedResponseCommitment> forwardedResponses = null, string authenticationToken = null)
            {
                // The object initializer runs after the property initializer. Passing null for
                // forwardedResponses therefore replaces the request's default empty list with
                // null, and the other collections stay null when omitted.
                var request = new SaveResponsesOperationRequest
                    {
                        IncomingPackage = new IncomingPackage
                        {
                            Id = packageId
                        },
                        AddedAttachments = added,
                        RemovedAttachments = removed,
                        ModifiedResponses = modified,
                        ForwardedResponses = forwardedResponses
                    };

                Execute(repositoryId, request, authenticationToken);
            }

            public async Task ExecuteAsync(string repositoryId, Guid packageId, System.Collections.Generic.ICollection<ResponseChangeSet> added = null, System.Collections.Generic.ICollection<ResponseChangeSet> removed = null, System.Collections.Generic.ICollection<ResponseChangeSet> modified = null, System.Collections.Generic.ICollection<ForwardedResponseCommitment> forwardedResponses = null, string authenticationToken = null, CancellationToken cancellationToken = default)
            {
                var request = new SaveResponsesOperationRequest
                {
                    IncomingPackage = new IncomingPackage { Id = packageId },
                    AddedAttachments = added,
                    RemovedAttachments = removed,
                    ModifiedResponses = modified,
                    ForwardedResponses = forwardedResponses
                };
                // ConfigureAwait(false) lets the continuation run without returning to the
                // caller's synchronization context.
                await ExecuteAsync(repositoryId, request, authenticationToken, cancellationToken).ConfigureAwait(false);
            }

            private void Execute(string repositoryId, SaveResponsesOperationRequest request, string authenticationToken)
            {
                // The projection lists IncomingPackage and the four change collections but not
                // Response, so Response is not among the values named for the client.
                m_client.Create<SaveResponsesOperationRequest>(request, x => new { IncomingPackage = x.IncomingPackage, AddedAttachments = x.AddedAttachments, RemovedAttachments = x.RemovedAttachments, ModifiedResponses = x.ModifiedResponses, ForwardedResponses = x.ForwardedResponses }, repositoryId: repositoryId, authenticationToken: authenticationToken);
            }

            private async Task ExecuteAsync(string repositoryId, SaveResponsesOperationRequest request, string authenticationToken, CancellationToken cancellationToken)
            {
                // This uses the same projection as the blocking path, and passes the cancellation
                // token to the client call by name.
                await m_client.AsyncOperationExecuteAsync<SaveResponsesOperationRequest>(repositoryId, request, x => new { IncomingPackage = x.IncomingPackage, AddedAttachments = x.AddedAttachments, RemovedAttachments = x.RemovedAttachments, ModifiedResponses = x.ModifiedResponses, ForwardedResponses = x.ForwardedResponses }, authenticationToken, cancellationToken: cancellationToken).ConfigureAwait(false);
            }
        }
    }
}
