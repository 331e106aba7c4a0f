/*
 * Holds nested types of `Operations`. It contains enums with fixed numeric values, the
 * asynchronous upload-end call with its polling schedule, the request and response types of an
 * upload start, an asynchronous owned-projects query, and the interfaces of per-operation classes.
 * Most interfaces pair a blocking `Execute` with an `ExecuteAsync`, and some overload by id or by
 * entity. The upload flow runs in order: start transactions, write blobs to their URIs, then end
 * the uploads, as `CopyProjectCoverLetterTemplates` does.
 */
namespace BTSTypes {
    using BRIRIBEX.Model.Enum;
    using Microsoft.WindowsAzure.Storage.Blob;
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Linq.Expressions;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Xml.Serialization;
    using SupplyChain.Authentication;

    /// <summary>
    /// Dedicates partial class to contain all generetad Operation Classes.
    /// To make modification into class prototype, use similar parital class elsewhere in code base. 
    /// </summary>
    public partial class Operations : IOperations
    {
        #region Operation Contract Classes

        /// <summary>
        /// Values are explicit, so reordering members does not change their numbers.
        /// </summary>
        public enum PackageDraftType
        {
            New = 0,
            Saved = 1,
            ForwardIncoming = 2,
            CopyIncoming = 3,
            CopyOutgoing = 4,
            NewVersion = 5,
        }

        /// <summary>
        /// Shares four names with `PackageDraftType`, but with values one lower. For example,
        /// `ForwardIncoming` is 1 here and 2 there, so a numeric cast between the two enums maps to
        /// the wrong member.
        /// </summary>
        public enum TemplateType
        {
            NoTemplate = 0,
            ForwardIncoming = 1,
            CopyIncoming = 2,
            CopyOutgoing = 3,
            NewVersion = 4,
        }

        public enum PweLinkType
        {
            None = 0,
            Package = 1,
            Item = 2,
        }

        public enum UpgradeStatus
        {
            None = 0,
            Acting = 1,
            Done = 2,
            Failed = 3,
        }

        public sealed partial class UploadEndOperationClass : IUploadEndOperationClass {
            public async Task<IEnumerable<UploadEndOut>> ExecuteAsync(string repositoryId, IEnumerable<UploadEndIn> input, string authenticationToken = null) {
                var inputArr = input.ToArray();
                var minDelay = TimeSpan.FromMilliseconds(500);
                // The base interval is 5 ms per input. The initial delay compares ten times that
                // base against 500 ms before the base itself is clamped. With 10 inputs, the base
                // is 50 ms, so the first delay is 50 ms and later ones are 500 ms. With 5 inputs,
                // both are 500 ms. With 200 inputs, both are 1000 ms. An empty input gives 500 ms
                // for both.
                var polingInterval = TimeSpan.FromMilliseconds(inputArr.Count() * 5);
                var initialDelay = new System.TimeSpan(polingInterval.Ticks * 10) < minDelay ? minDelay : polingInterval;
                polingInterval = polingInterval < minDelay ? minDelay : polingInterval;
                // Returns `initialDelay` for argument 0 and `polingInterval` for every other
                // argument.
                Func<uint, TimeSpan> timeSpanCalc = i => i == 0 ? initialDelay : polingInterval;
                
                // Each upload pairs its chosen `FileName` with its `TransactionId`. Only `Uploads`
                // is sent, and only `Response` is read back.
                var response = await m_client.AsyncOperationExecuteAsync<UploadEndRequest, UploadEndResponse>(
                    repositoryId,
                    new UploadEndRequest
                    {
                        Uploads = inputArr.Select(x => new UploadEndRequest.UploadEndRequestInfo { FileName = x.FileName, TransactionId = x.UploadTransactionId }).ToList()
                    },
                    x => x.Uploads,
                    x => x.Response,
                    authenticationToken,
                    getPollingIntervalFunc: timeSpanCalc).ConfigureAwait(false);

                // Results follow the response's order, not the input's. Each result keeps its
                // `TransactionId`, so callers can match results to inputs by id.
                return response.NewFiles.Select(x => new UploadEndOut { File = x.File, UploadTransactionId = x.TransactionId }).ToArray();
            }
        }

        #region UploadStart
        /// <summary>
        /// `UploadUri` is the blob address that `CopyCoverLetterTemplateFileAsync` writes the file
        /// content to.
        /// </summary>
        public class UploadStartOut
        {
            public string UploadTransactionId { get; set; }
            public string UploadUri { get; set; }
        }
        private class UploadStartRequest : WSGSharp.IOperationRequest
        {
            [WSGSharp.RelatedClass("UploadStart_Resp", "UploadStartResp", WSGSharp.Direction.Forward, false, null)]
            public UploadStartResponse Response { get; set; }
            /// <summary>
            /// `FilesCount` is the number of transactions to open. `UploadTimeSpan` is optional.
            /// </summary>
            public int FilesCount { get; set; }
            public long? UploadTimeSpan { get; set; }
        }
        private class UploadStartResponse
        {
            /// <summary>
            /// Each part carries the transaction id and URI that an upload start yields for one
            /// file.
            /// </summary>
            public ICollection<UploadStartResponsePart> Transactions { get; set; }

            public class UploadStartResponsePart
            {
                public string TransactionId { get; set; }
                public string Uri { get; set; }
            }
        }
        #endregion

        public async Task<ICollection<GetAllOwnedProjectsResponse.Project>> ExecuteAsync(
           string authenticationToken = null,
           CancellationToken cancellationToken = default) {
            // Uses no repository id and an empty request, and sends nothing through the
            // projection. It returns only the `Projects` of the response, and the cancellation
            // token is passed through.
            return (await m_client.AsyncOperationExecuteAsync<GetAllOwnedProjectsRequest, GetAllOwnedProjectsResponse>(
                null,
                new GetAllOwnedProjectsRequest
                {

                },
                x => new { },
                x => x.Response,
                authenticationToken,
                cancellationToken: cancellationToken).ConfigureAwait(false)).Projects;
        }

        public partial interface IAcknowledgeIncomingPackageOperationClass
        {
            /// <summary>
            /// Both overloads exist to take either the package id or the package entity.
            /// </summary>
            void Execute(string repositoryId, Guid packageId, string authenticationToken = null);

            void Execute(string repositoryId, IncomingPackage package, string authenticationToken = null);

            System.Threading.Tasks.Task ExecuteAsync(string repositoryId, Guid packageId, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken));

            System.Threading.Tasks.Task ExecuteAsync(string repositoryId, IncomingPackage package, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken));
        }

        public partial interface ICancelAnswerReviewRequestOperationClass
        {
            void Execute(string repositoryId, Guid answerId, string authenticationToken = null);

            System.Threading.Tasks.Task ExecuteAsync(string repositoryId, Guid answerId, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken));
        }

        public partial interface IDelegateIncomingPackageRecipientOperationClass
        {
            void Execute(string repositoryId, Guid incomingPackageRecipientId, Guid projectParticipantId, string authenticationToken = null);

            void Execute(string repositoryId, IncomingPackageRecipient incomingPackageRecipient, ProjectParticipant projectParticipant, string authenticationToken = null);

            System.Threading.Tasks.Task ExecuteAsync(string repositoryId, Guid incomingPackageRecipientId, Guid projectParticipantId, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken));

            System.Threading.Tasks.Task ExecuteAsync(string repositoryId, IncomingPackageRecipient incomingPackageRecipient, ProjectParticipant projectParticipant, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken));
        }

        public partial interface IDraftDraftPackageOperationClass
        {
            /// <summary>
            /// Returns the full `GetDraftResponse`, both blocking and asynchronously.
            /// </summary>
            GetDraftResponse Execute(string repositoryId, Guid packageId, string authenticationToken = null);

            System.Threading.Tasks.Task<GetDraftResponse> ExecuteAsync(string repositoryId, Guid packageId, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken));
        }

        public partial interface IGetCorrespondenceAnswerFileOperationClass
        {
            /// <summary>
            /// Only a blocking form is declared, returning the `File` for the given id.
            /// </summary>
            File Execute(string repositoryId, Guid fileId, string authenticationToken = null);
        }

        public partial interface IGetCorrespondenceQuestionFileOperationClass
        {
            File Execute(string repositoryId, Guid fileId, string authenticationToken = null);
        }

        public partial interface IGetDraftPackageV2OperationClass
        {
            /// <summary>
            /// The draft kind is given as a `TemplateType`, not a `PackageDraftType`, together with
            /// the draft, template and project ids.
            /// </summary>
            BTSTypes.Operation.GetDraftPackageV2.DraftInfoV2 Execute(string repositoryId, Guid draftId, Guid templateId, Guid projectId, TemplateType type, string authenticationToken = null);
        }

        public partial interface IGetPossibleAnswerReviewersOperationClass
        {
            ICollection<GetPossibleAnswerReviewersResponse.ProjectParticipantInfo> Execute(string repositoryId, Guid answerId, string authenticationToken = null);

            System.Threading.Tasks.Task<ICollection<GetPossibleAnswerReviewersResponse.ProjectParticipantInfo>> ExecuteAsync(string repositoryId, Guid answerId, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken));
        }

        public partial interface IGetPossibleIncomingPackageRecipientsDelegatesOperationClass
        {
            /// <summary>
            /// Both overloads exist to take either the recipient id or the recipient entity, and
            /// they return the class's `OperationOutput`.
            /// </summary>
            GetPossibleIncomingPackageRecipientsDelegatesOperationClass.OperationOutput Execute(string repositoryId, Guid incomingPackageRecipientId, string authenticationToken = null);

            GetPossibleIncomingPackageRecipientsDelegatesOperationClass.OperationOutput Execute(string repositoryId, IncomingPackageRecipient incomingPackageRecipient, string authenticationToken = null);

            System.Threading.Tasks.Task<GetPossibleIncomingPackageRecipientsDelegatesOperationClass.OperationOutput> ExecuteAsync(string repositoryId, Guid incomingPackageRecipientId, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken));

            System.Threading.Tasks.Task<GetPossibleIncomingPackageRecipientsDelegatesOperationClass.OperationOutput> ExecuteAsync(string repositoryId, IncomingPackageRecipient incomingPackageRecipient, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken));
        }

        public partial interface IRequestAnswerReviewOperationClass
        {
            void Execute(string repositoryId, Guid answerId, Guid projectParticipantId, string comment, string authenticationToken = null);

            System.Threading.Tasks.Task ExecuteAsync(string repositoryId, Guid answerId, Guid projectParticipantId, string comment, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken));
        }

        public partial interface ISaveCorrespondenceResponseClass
        {
            void Execute(string repositoryId, SaveCorrespondenceResponseRequest request, string authenticationToken = null);

            System.Threading.Tasks.Task ExecuteAsync(string repositoryId, SaveCorrespondenceResponseRequest request, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken));
        }

        public partial interface ISaveResponsesOperationClass
        {
            /// <summary>
            /// Each change set is optional and defaults to null, so a call may send only the kinds
            /// of change it has.
            /// </summary>
            void Execute(string repositoryId, Guid packageId, ICollection<ResponseChangeSet> added = null, ICollection<ResponseChangeSet> removed = null, ICollection<ResponseChangeSet> modified = null, ICollection<ForwardedResponseCommitment> forwardedResponses = null, string authenticationToken = null);

            System.Threading.Tasks.Task ExecuteAsync(string repositoryId, Guid packageId, ICollection<ResponseChangeSet> added = null, ICollection<ResponseChangeSet> removed = null, ICollection<ResponseChangeSet> modified = null, ICollection<ForwardedResponseCommitment> forwardedResponses = null, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken));
        }

        public partial interface ISendCorrespondenceResponseClass
        {
            void Execute(string repositoryId, Guid responseId, string authenticationToken = null);

            System.Threading.Tasks.Task ExecuteAsync(string repositoryId, Guid responseId, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken));
        }

        public partial interface ISendQuestionAnswerReviewResponseOperationClass
        {
            void Execute(string repositoryId, Guid answerId, SendQuestionAnswerReviewResponseRequest.AnswerReviewResponseStatus status, string comment, string authenticationToken = null);

            System.Threading.Tasks.Task ExecuteAsync(string repositoryId, Guid answerId, SendQuestionAnswerReviewResponseRequest.AnswerReviewResponseStatus status, string comment, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken));
        }

        public partial interface ISendShareNotificationsOperationClass
        {
            /// <summary>
            /// Unlike the other operations, it takes no authentication token and no cancellation
            /// token.
            /// </summary>
            void Execute(string repositoryId, Guid packageId, string comment, PackageDirectionType packageType, IEnumerable<Guid> selectedIds);

            System.Threading.Tasks.Task ExecuteAsync(string repositoryId, Guid packageId, string comment, PackageDirectionType packageType, IEnumerable<Guid> selectedIds);
        }

        public partial interface ISendTestNotificationOperationClass
        {
            void Execute(string receiverEmail, string senderEmail, string repositoryId, string authenticationToken = null);

            System.Threading.Tasks.Task ExecuteAsync(string receiverEmail, string senderEmail, string repositoryId, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken));
        }

        public partial interface IUploadEndOperationClass
        {
            /// <summary>
            /// `BeginExecute` returns a process id, which `EndExecute` or `TryEndExecute` later
            /// takes. `EndExecute`'s `polingInterval` defaults to a zero `TimeSpan`.
            /// </summary>
            Guid BeginExecute(string repositoryId, IEnumerable<UploadEndOperationClass.UploadEndIn> input, string authenticationToken = null);

            IEnumerable<UploadEndOperationClass.UploadEndOut> EndExecute(Guid processId, TimeSpan polingInterval = default(TimeSpan), string authenticationToken = null);

            /// <summary>
            /// The blocking form that `CopyProjectCoverLetterTemplates` calls to close its uploads.
            /// </summary>
            IEnumerable<UploadEndOperationClass.UploadEndOut> Execute(string repositoryId, IEnumerable<UploadEndOperationClass.UploadEndIn> input, string authenticationToken = null);

            System.Threading.Tasks.Task<IEnumerable<UploadEndOperationClass.UploadEndOut>> ExecuteAsync(string repositoryId, IEnumerable<UploadEndOperationClass.UploadEndIn> input, string authenticationToken = null);

            bool TryEndExecute(Guid processId, out IEnumerable<UploadEndOperationClass.UploadEndOut> output, string authenticationToken = null);
        }
        #endregion
    }

}
