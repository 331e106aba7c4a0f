/*
 * Sends a correspondence response by its id, in blocking and asynchronous forms. The request
 * carries only ResponseId, which its constructor sets. The operation class builds a new request
 * for each call and passes it to the injected client, using Create on the blocking path and
 * AsyncOperationExecuteAsync on the asynchronous one.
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
        /// Class SendCorrespondenceResponseRequest.
        /// </summary>
        public class SendCorrespondenceResponseRequest : IOperationRequest
        {
            /// <summary>
            /// Gets the response id.
            /// </summary>
            /// <value>The response id.</value>
            public Guid ResponseId { get; set; }

            /// <summary>
            /// Initializes a new instance of the <see cref="SendCorrespondenceResponseRequest"/> class.
            /// </summary>
            public SendCorrespondenceResponseRequest(Guid responseId)
            {
                ResponseId = responseId;
            }
        }

        /// <summary>
        /// Class SendCorrespondenceResponseClass.
        /// </summary>
        public sealed class SendCorrespondenceResponseClass : ISendCorrespondenceResponseClass
        {
            private readonly Client m_client;

            /// <summary>
            /// The internal constructor means instances can only be created inside this assembly.
            /// </summary>
            internal SendCorrespondenceResponseClass(Client client)
            {
                m_client = client;
            }

            public void Execute(string repositoryId, Guid responseId, string authenticationToken = null)
            {
                // No projection is passed here, unlike the asynchronous path, which names
                // ResponseId explicitly.
                m_client.Create(new SendCorrespondenceResponseRequest(responseId), repositoryId: repositoryId, authenticationToken: authenticationToken);
            }

            public async Task ExecuteAsync(string repositoryId, Guid responseId, string authenticationToken = null, CancellationToken cancellationToken = default)
            {
                // The projection names ResponseId as the single value sent, and the cancellation
                // token is passed by name.
                await m_client.AsyncOperationExecuteAsync<SendCorrespondenceResponseRequest>(repositoryId, new SendCorrespondenceResponseRequest(responseId), x => new { ResponseId = x.ResponseId }, authenticationToken, cancellationToken: cancellationToken).ConfigureAwait(false);
            }
        }
    }
}
