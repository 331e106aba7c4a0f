/*
 * Sends a reviewer's accept or reject verdict on a question answer, in blocking and asynchronous
 * forms. Each call builds a new request from the answer id, status and comment. It hands that
 * request to the injected client with a projection naming those three properties, using Create on
 * the blocking path and AsyncOperationExecuteAsync on the asynchronous one.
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
        public sealed class SendQuestionAnswerReviewResponseRequest : IOperationRequest
        {
            /// <summary>
            /// The numeric values are fixed explicitly, so 0 is Unknown, which is also the value
            /// Status holds when it is never set.
            /// </summary>
            public enum AnswerReviewResponseStatus
            {
                /// <summary>
                /// Unknown.
                /// </summary>
                Unknown = 0,

                /// <summary>
                /// Accepted.
                /// </summary>
                Accepted = 1,
                /// <summary>
                /// Rejected.
                /// </summary>
                Rejected = 2
            }

            public Guid AnswerId { get; set; }
            /// <summary>
            /// This is Unknown (0) on a new request, but both Execute overloads set it from the
            /// caller's argument.
            /// </summary>
            public AnswerReviewResponseStatus Status { get; set; }
            public string Comment { get; set; }
        }

        public sealed class SendQuestionAnswerReviewResponseOperationClass : ISendQuestionAnswerReviewResponseOperationClass
        {
            private readonly Client m_client;

            internal SendQuestionAnswerReviewResponseOperationClass(Client client)
            {
                m_client = client;
            }

            public void Execute(string repositoryId, Guid answerId, SendQuestionAnswerReviewResponseRequest.AnswerReviewResponseStatus status, string comment,
                string authenticationToken = null)
            {
                var request = new SendQuestionAnswerReviewResponseRequest { AnswerId = answerId, Status = status, Comment = comment };

                // The projection lists AnswerId, Status and Comment, matching the asynchronous
                // call so both paths name the same fields.
                m_client.Create(request, x => new { x.AnswerId, x.Status, x.Comment }, repositoryId: repositoryId,
                    authenticationToken: authenticationToken);
            }

            public async Task ExecuteAsync(string repositoryId, Guid answerId,
                SendQuestionAnswerReviewResponseRequest.AnswerReviewResponseStatus status, string comment,
                string authenticationToken = null,
                CancellationToken cancellationToken = default)
            {
                var request = new SendQuestionAnswerReviewResponseRequest { AnswerId = answerId, Status = status, Comment = comment };

                // ConfigureAwait(false) avoids resuming on the caller's synchronization context
                // after the client call completes.
                await m_client.AsyncOperationExecuteAsync<SendQuestionAnswerReviewResponseRequest>(repositoryId, request,
                    x => new { x.AnswerId, x.Status, x.Comment }, authenticationToken, cancellationToken: cancellationToken).ConfigureAwait(false);
            }
        }
    }
}
