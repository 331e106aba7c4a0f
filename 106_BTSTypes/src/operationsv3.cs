/*
 * Wraps a WSGSharp client so that server operations can be run as typed C# calls: the constructor
 * tells the client which class name stands for each request and response type, and the methods and
 * nested classes then send those types through it. UploadStart builds an UploadStartRequest, sends
 * it with client Create and turns the returned transactions into UploadStartOut objects. The
 * nested request classes carry their inputs as plain properties or as RelatedClass-tagged
 * relations to other objects, and the operation classes run them. Those operation classes build a
 * request and send it either synchronously through Create or asynchronously through
 * AsyncOperationExecuteAsync. Type names are registered in the constructor, before any of these
 * calls go through the same client.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Linq.Expressions;
using System.Threading.Tasks;
using BRIRIBEX.Model.Enum;
using WSGSharp;

namespace BTSTypes
{

    public partial class Operations : IOperations
    {

        /// <summary>
        /// Starts the upload sequence.
        /// </summary>
        /// <param name="repositoryId">The repository id.</param>
        /// <returns>An object which contains the details of
        /// the upload transaction and the details for uploading data.<see cref="UploadStartOut"/></returns>
        public Operations.UploadStartOut UploadStart(string repositoryId, TimeSpan? transactionTimeSpan, string authenticationToken = null)
        {
            // Asks for exactly one file slot and unwraps it with Single(), which throws
            // InvalidOperationException if the server returns zero transactions or more than one,
            // so the caller either gets one UploadStartOut or an exception.
            return UploadStart(repositoryId, 1, transactionTimeSpan, authenticationToken).Single();
        }

        /// <summary>
        /// Starts the upload sequence.
        /// </summary>
        /// <param name="repositoryId">The repository id.</param>
        /// <returns>An object which contains the details of
        /// the upload transaction and the details for uploading data.<see cref="UploadStartOut"/></returns>
        public ICollection<Operations.UploadStartOut> UploadStart(string repositoryId, int uploadedFilesCount, TimeSpan? transactionTimeSpan = null, string authenticationToken = null)
        {
            // The optional timeout is sent as a tick count rather than a TimeSpan: a null timeout
            // stays null, and 5 minutes becomes 5 × 60 × 10,000,000 = 3,000,000,000 ticks.
            var uploadStartRequest =
                new UploadStartRequest()
            {
                FilesCount = uploadedFilesCount,
                UploadTimeSpan = transactionTimeSpan == null ? default(long?) : transactionTimeSpan.Value.Ticks
            };

            // The first lambda names the request properties FilesCount and UploadTimeSpan, and the
            // second names Response, whose Transactions are read from the created object. Each
            // transaction's TransactionId and Uri are copied into a new UploadStartOut, one output
            // per returned transaction.
            var outs = m_client.Create(
                uploadStartRequest,
                x => new { x.FilesCount, x.UploadTimeSpan },
                x => new { x.Response },
                repositoryId,
                authenticationToken).Response.Transactions.Select(
                 x => new UploadStartOut { UploadTransactionId = x.TransactionId, UploadUri = x.Uri });

            // Select is deferred, so ToList runs the projection once here and hands back a
            // concrete list instead of a lazy sequence tied to the response.
            return outs.ToList();
        }

        /// <summary>
        /// Translates the filter keys used on the client side into PackagesFilter values: "showAll"
        /// leaves archived packages out, while "showAllAll" includes them. Reading a key not listed
        /// here through the indexer throws KeyNotFoundException.
        /// </summary>
        private readonly Dictionary<string, PackagesFilter> ClientFilterToServer = new Dictionary<string, PackagesFilter>
            {
                {"showAll", PackagesFilter.AllExceptArchived},
                {"showAssignedToMe", PackagesFilter.AssignedToMe},
                {"showCompleted", PackagesFilter.Completed},
                {"showAllAll", PackagesFilter.AllWithArchived}
            };

        /// <summary>
        /// Registers the name of every request and response type on the given client, and also an
        /// AsyncOp wrapper type for each one that is an operation request. This must run before
        /// requests of those types are sent through the same client.
        /// </summary>
        internal Operations(WSGSharp.Client client)
        {
            m_client = client;

            // Maps each CLR type to the class name string registered for it on the client. The
            // names do not always follow the type names, for example SaveFileBindingsRequest is
            // "SaveBFs" and GetAllExistingProjectRepositoryIdsRequest is "GetAllPrjGuids", so look
            // a name up here rather than deriving it. A collection initializer calls Add, so
            // listing the same type twice throws ArgumentException when the constructor runs.
            var operationTypes = new Dictionary<Type, string>
            {
                        { typeof(AcknowledgeIncomingPackageRequest), "AcknowledgeIncomingPackage" },
                                    { typeof(AddAdditionalReviewersRequest), "AddAdditionalReviewers" },
                                    { typeof(AddAdditionalReviewersV2Request), "AddAdditionalReviewersV2" },
                                    { typeof(AddAnswerAdvisorsRequest), "AddAnswerAdvisors" },
                                    { typeof(AddAnswerAdvisorsV2Request), "AddAnswerAdvisorsV2" },
                                    { typeof(AddExtractedFilesToPackageRequest), "AddExtractedFilesToPackage" },
                                    { typeof(ArchiveRequest), "ArchiveReq" },
                                    { typeof(ArchiveResponse), "ArchiveResp" },
                                    { typeof(CancelAnswerReviewRequestRequest), "CancelAnswerReviewRequest" },
                                    { typeof(CancelExtractRequest), "CancelExtract" },
                                    { typeof(CheckAddedExtractedFilesToPackageRequest), "CheckAddedExtractedFilesToPackage" },
                                    { typeof(CheckDxMRequest), "CheckProjectDxM" },
                                    { typeof(CheckProjectRequest), "CheckProject" },
                                    { typeof(GetClientAnnouncementRequest), "GetClientAnnouncement" },
                                    { typeof(CheckRepositoryRequest), "CheckRepository" },
                                    { typeof(CheckOrgDbRequest), "CheckOrgDb" },
                                    { typeof(CompressOperation), "Compress" },
                                    { typeof(CompressSubmitOperation), "CompressSubmit" },
                                    { typeof(CopyForwardedResponsesResponse), "CopyForwardedResponsesResp" },
                                    { typeof(CopyProjectSettingsRequest), "CopyProjectSettings" },
                                    { typeof(CreateProjectParticipantsRequest), "CreateProjParticipants" },
                                    { typeof(DisableProjectOperation), "DisableProject" },
                                    { typeof(DelegateIncomingPackageRecipientRequest), "DelegateIncomingPackageRecipient" },
                                    { typeof(DeleteProjectDxmOperation), "DeleteProjectDxM" },
                                    { typeof(DummyPingRequest), "DummyPing" },
                                    { typeof(DummyPingResponse), "DummyPingResp" },
                                    { typeof(DummyTestRequest), "DummyTest" },
                                    { typeof(DummyTestResponse), "DummyTestResp" },
                                    { typeof(EnableProjectOperation), "EnableProject" },
                                    { typeof(FindReferencedPackagesRequest), "FindReferencedPackages" },
                                    { typeof(ForwardIncomingRfiRequest), "ForwardIncomingRfi" },
                                    { typeof(GenerateAttributeTemplateXlsRequest), "GenerateAttributeTemplateXls" },
                                    { typeof(GenerateAttributeTemplateXlsResponse), "GenerateAttributeTemplateXlsResp" },
                                    { typeof(GenerateCoverLetterOperation), "GenerateCoverLetter" },
                                    { typeof(GenerateDxMTemplateXlsRequest), "GenerateDxMTemplateXls" },
                                    { typeof(GenerateDxMTemplateXlsResponse), "GenerateDxMTemplateXlsResp" },
                                    { typeof(GenerateNotificationOperationRequest), "GenerateNotification" },
                                    { typeof(GeneratePackagesInfoXlsRequest), "GeneratePackagesInfoXls" },
                                    { typeof(GeneratePweLinkRequest), "GeneratePweLink" },
                                    { typeof(GetAcceptInviteDefaultProjectRequest), "GetAcceptInviteDefaultProject" },
                                    { typeof(GetAllExistingProjectRepositoryIdsRequest), "GetAllPrjGuids" },
                                    { typeof(GetAllExistingProjectRepositoryIdsResponse), "GetAllPrjGuidsResp" },
                                    { typeof(GetAssetWiseConfigurationsRequest), "GetAssetWiseConfigurations" },
                                    { typeof(GetAssetWiseConfigurationsResponse), "GetAssetWiseConfigurationsResp" },
                                    { typeof(GetCorrespondenceAnswerFileRequest), "GetCorrespondenceAnswerFile" },
                                    { typeof(GetCorrespondenceAnswerFileResponse), "GetCorrespondenceAnswerFileResp" },
                                    { typeof(GetCorrespondenceQuestionFileRequest), "GetCorrespondenceQuestionFile" },
                                    { typeof(GetCorrespondenceQuestionFileResponse), "GetCorrespondenceQuestionFileResp" },
                                    { typeof(GetDefaultNotificationSettingsOperationRequest), "GetDefaultNotificationSettings" },
                                    { typeof(GetDraftPackageListRequest), "GetDraftPackageList" },
                                    { typeof(GetIncomingPackageListRequest), "GetIncomingPackageList" },
                                    { typeof(GetIncomingPackageListV2Request), "GetIncomingPackageListV2" },
                                    { typeof(GetIncomingPackageRequest), "GetIncomingPackage" },
                                    { typeof(GetIncomingPackageRequestV2), "GetIncomingPackageV2" },
                                    { typeof(GetOutgoingPackageListRequest), "GetOutgoingPackageList" },
                                    { typeof(GetAuditRequest), "GetAudit" },
                                    { typeof(GetPackageAuditRequest), "GetPackageAudit" },
                                    { typeof(GetLinkedProjectsInfoRequest), "GetLinkedProjectsInfo" },
                                    { typeof(GetParticipantsRequest), "GetLinkedParticipants" },
                                    { typeof(CopyForwardedResponsesRequest), "CopyForwardedResponses" },
                                    { typeof(GetPackagePdfDocumentsRequest), "GetPackagePdfXfdfItems" },
                                    { typeof(GetPdfXfdfRequest), "GetPdfXfdf" },
                                    { typeof(GetRelatedVersionedDocumentsRequest), "GetPdfXfdfVersionedItems" },
                                    { typeof(GetPossibleAdditionalReviewersRequest), "GetPosibleAdditionalReviewers" },
                                    { typeof(GetPossibleAnswerAdvisorsRequest), "GetPosibleAnswerAdvisors" },
                                    { typeof(GetPossibleIncomingPackageRecipientsDelegatesRequest), "GetPosibleIncomingPackageRecipientsDelegates" },
                                    { typeof(GetPossibleRecipientsRequest), "GetPosibleRecipients" },
                                    { typeof(GetPossibleAnswerReviewersRequest), "GetPossibleAnswerReviewers" },
                                    { typeof(GetOrCreateProjectByBcKeyOperationRequest), "GetOrCreateProjectByBcKey" },
                                    { typeof(GetProjectByBcKeyOperationRequest), "GetProjectByBcKey" },
                                    { typeof(GetRelatedItemsInfoRequest), "GetRelatedItemsInfo" },
                                    { typeof(GetPackageContentsFileRequest), "GetPackageContentsFile" },
                                    { typeof(GetPackageContentsFileResponse), "GetPackageContentsFileResp" },
                                    { typeof(GetSettingsBlobUriRequest), "GetExternalSystemSettingsBlob" },
                                    { typeof(GetServerlUrlByProjectRequest), "GetServerUrlByProject" },
                                    { typeof(GetPwDocsResponseStatusRequest), "GetPWDocsResponseStatus" },
                                    { typeof(GetPwDocsResponseStatusResponse), "GetPWDocsResponseStatusResp" },
                                    { typeof(GetPWProjectAttributesRequest), "GetPWProjectAttributes" },
                                    { typeof(ImportPackageContentsRequest), "ImportPackageContents" },
                                    { typeof(ImportPackageContentsResponse), "ImportPackageContentsResp" },
                                    { typeof(ImportPackageResponsesRequest), "ImportPackageResponses" },
                                    { typeof(ImportPackageResponsesResponse), "ImportPackageResponsesResp" },
                                    { typeof(GetPackageResponsesFileRequest), "GetPackageResponsesFile" },
                                    { typeof(GetPackageResponsesFileResponse), "GetPackageResponsesFileResp" },
                                    { typeof(GetProjectLinkInviteDataRequest), "GetProjLinkInviteData" },
                                    { typeof(GetExistingProjectLinksRequest), "GetProjLinks" },
                                    { typeof(GetRfiQuestionFileRequest), "GetRfiQuestionFile" },
                                    { typeof(GetRfiQuestionFileResponse), "GetRfiQuestionFileResp" },
                                    { typeof(GetRfiAnswerFileRequest), "GetRfiAnswerFile" },
                                    { typeof(GetRfiAnswerFileResponse), "GetRfiAnswerFileResp" },
                                    { typeof(InitiateLinkProjectsRequest), "InitiateLinkProjects" },
                                    { typeof(InitiateLinkProjectsResponse), "InitiateLinkProjectsResp" },
                                    { typeof(IssueRequest), "Issue" },
                                    { typeof(LinkProjectsInvitationRespondRequest), "LinkProjectsInvitationRespond" },
                                    { typeof(MergeWithProjectNotificationSettingsOperationRequest), "MergeWithProjectNotificationSettings" },
                                    { typeof(ProcessExternalFilesOperation), "ProcessExternalFiles" },
                                    { typeof(RecallRequest), "Recall" },
                                    { typeof(RecallResponse), "RecallResponse" },
                                    { typeof(RejectRequest), "RejectIP" },
                                    { typeof(RejectResponse), "RejectIPResp" },
                                    { typeof(RejectReviewOperation), "RejectReview" },
                                    { typeof(SendShareNotificationsRequest), "SendShareNotifications" },
                                    { typeof(RequestAnswerReviewRequest), "RequestAnswerReview" },
                                    { typeof(SaveCorrespondenceResponseRequest), "SaveCorrResponse" },
                                    { typeof(SendCorrespondenceResponseRequest), "SendCorrResponse" },
                                    { typeof(SaveDraftRequest), "SaveThisDraft" },
                                    { typeof(SaveProjectParticipantsRequest), "SaveProjParticipants" },
                                    { typeof(SaveQuestionAnswerOperation), "SaveQuestionAnswer" },
                                    { typeof(SaveFileBindingsRequest), "SaveBFs" },
                                    { typeof(SaveResponsesOperationRequest), "SaveResponses" },
                                    { typeof(SaveResponsesOperationResponse), "SaveResponsesResp" },
                                    { typeof(SaveRfiDraftRequest), "SaveThisRfiDraft" },
                                    { typeof(SendForReviewOperation), "SendForReview" },
                                    { typeof(SendQuestionAnswerOperation), "SendQuestionAnswer" },
                                    { typeof(SendQuestionAnswerReactionOperation), "SendQuestionAnswerReaction" },
                                    { typeof(SendQuestionAnswerReactionV2Operation), "SendQuestionAnswerReactionV2" },
                                    { typeof(SendQuestionAnswerReviewResponseRequest), "SendQuestionAnswerReviewResponse" },
                                    { typeof(SendResponsesOperation), "SendResponses" },
                                    { typeof(SendResponsesOperationResponse), "SendResponsesResp" },
                                    { typeof(SendTestNotificationRequest), "SendTestNotification" },
                                    { typeof(SetExtractFilesErrorProcessedRequest), "SetExtractFilesErrorProcessed" },
                                    { typeof(SetPackagePurposeResponsesOrderRequest), "SetPackagePurposeResponsesOrder" },
                                    { typeof(SetPackagePurposeTemplatesOrderRequest), "SetPackagePurposeTemplatesOrder" },
                                    { typeof(SetProjectSetItemAttributeTemplatesOrderRequest), "SetPackageItemAttributeTemplatesOrder" },
                                    { typeof(SetDxMRequest), "SetProjectDxM" },
                                    { typeof(SubmitCoverLetterOperation), "SubmitCoverLetter" },
                                    { typeof(SyncPWProjectAttributesRequest), "SyncPWProjectAttributes" },
                                    { typeof(UnlockResponsesOperation), "UnlockResponse" },
                                    { typeof(UnlockResponsesOperationResponse), "UnlockResponseResp" },
                                    { typeof(RespondServiceCommunicatorRequest), "RespServcComm" },
                                    { typeof(RespondServiceCommunicatorResponse), "RespServcCommResp" },
                                    { typeof(JoinExistingLinkRequest), "JoinExistingLink" },
                                    { typeof(GetSinglePendingInviteNotificationRequest), "GetSinglePendingInviteNotification" },
                                    { typeof(EnableInstantInviteNotificationsRequest), "EnableInstantInviteNotifications" },
                                    { typeof(GetAllOwnedProjectsRequest), "GetOwnedProjs" },
                                    { typeof(GetOutgoingPackageRequest), "GetOutgoingPackage" },
                                    { typeof(GetDraftRequest), "GetDraft" },
                                    { typeof(GetDraftPackageV2Request), "GetDraftPackageV2" },
                                    { typeof(UpgradeServiceRequest), "UpgradeService" },
                                    { typeof(UploadEndRequest), "UploadEnd" },
                                    { typeof(UploadStartRequest), "UploadStart" },
                                    { typeof(SaveCorrespondenceDraftRequest), "SaveCorrDraft" },
                                    { typeof(GetLinkCreatorIdRequest), "GetLinkCreatorId" },
                                    { typeof(GetLinkCreatorIdResponse), "GetLinkCreatorIdResp" },
                                    { typeof(GenerateRfiReportRequest), "GenerateRfiReport" },
                                    { typeof(GenerateRfiReportResponse), "GenerateRfiReportResp" },
                                };

            // Open generic definition AsyncOperationRequest<>; it is closed over each request type
            // further down to build that type's asynchronous wrapper.
            var iOperationRequestType = typeof(AsynchronousClientExtensions.AsyncOperationRequest<>);
            foreach (var type in operationTypes)
            {
                // Every entry is registered under its own name first, whether or not the filters
                // below then skip it.
                client.RegisterType(type.Key, type.Value);

                // Skips the open AsyncOperationRequest<> itself and any closed
                // AsyncOperationRequest<T>, so a wrapper is never wrapped again. Tracing the
                // cases: for AsyncOperationRequest<X>, IsConstructedGenericType is true and its
                // definition matches, and it is not a definition, so all three parts hold and it
                // is skipped. For a closed generic of another definition the second part fails and
                // it goes on. For a non-generic type the first part fails and it goes on.
                if ( type.Key.IsGenericType
                    && (!type.Key.IsConstructedGenericType ||
                         type.Key.GetGenericTypeDefinition() == iOperationRequestType)
                    && (!type.Key.IsGenericTypeDefinition ||
                         type.Key == iOperationRequestType)
                   )
                {
                    continue;
                }                

                // Only types implementing IOperationRequest get an AsyncOp wrapper.
                // AcknowledgeIncomingPackageRequest passes this check. ArchiveResponse, declared
                // below with no base type, is registered only as "ArchiveResp" and leaves the loop
                // here.
                if (!typeof(IOperationRequest).IsAssignableFrom(type.Key))
                {
                    continue;
                }

                // Builds the closed wrapper for this request, for example
                // AsyncOperationRequest<UploadStartRequest>. All wrappers share the single name
                // "AsyncOp", so the name alone does not tell which request a wrapper carries.
                var asyncOpRequestType = iOperationRequestType.MakeGenericType(type.Key);
                client.RegisterType(asyncOpRequestType, "AsyncOp");
            }
        }

        /// <summary>
        /// Stores the client but registers nothing, so none of the type-to-name mappings from the
        /// other constructor are added to the client here. The second argument is never read.
        /// </summary>
        internal Operations(WSGSharp.Client client, object notUsedParam)
        {
            m_client = client;
        }

        /// <summary>
        /// Matches at the end of a name an optional number in parentheses (group 2 holds the
        /// digits) and then an optional dot with at least one more character (group 3). For
        /// "report(2).pdf" the match is "(2).pdf", with group 2 = "2" and group 3 = ".pdf". For
        /// "x.y(2).pdf" the leftmost match starts at the first dot, so group 3 is ".y(2).pdf" and
        /// group 2 is empty. Both parts are optional, so every string matches, at least with an
        /// empty match at its end.
        /// </summary>
        private static readonly Regex s_nameChecker =
            new Regex(@"(\((\d+)\))?(\..+)?$", RegexOptions.IgnoreCase | RegexOptions.Compiled);

        /// <summary>
        /// The only input is the incoming package, sent as a relation under the
        /// "AcknowledgeIncomingPackage_IP" relationship to class "IP" in the Input direction.
        /// </summary>
        private class AcknowledgeIncomingPackageRequest : IOperationRequest
        {
            [WSGSharp.RelatedClass("AcknowledgeIncomingPackage_IP", "IP", WSGSharp.Direction.Input)]
            public IncomingPackage IncomingPackage { get; set; }
        }

        /// <summary>
        /// The four public overloads take a package id or a package object, each in a blocking and
        /// an awaitable form, and all build an AcknowledgeIncomingPackageRequest. They funnel into
        /// two private methods, which differ only in the client call they use.
        /// </summary>
        public sealed class AcknowledgeIncomingPackageOperationClass : IAcknowledgeIncomingPackageOperationClass
        {
            public AcknowledgeIncomingPackageOperationClass(WSGSharp.Client client)
            {
                m_client = client;
            }

            public void Execute(string repositoryId, Guid packageId, string authenticationToken = null)
            {
                var request = new AcknowledgeIncomingPackageRequest
                {
                    IncomingPackage = new IncomingPackage
                    {
                        Id = packageId
                    }
                };

                Execute(repositoryId, request, authenticationToken);
            }

            /// <summary>
            /// Wraps a package the caller already holds; the client call below still selects only
            /// its Id.
            /// </summary>
            public void Execute(string repositoryId, IncomingPackage package, string authenticationToken = null)
            {
                var request = new AcknowledgeIncomingPackageRequest { IncomingPackage = package };

                Execute(repositoryId, request, authenticationToken);
            }
            /// <summary>
            /// Async form of the id overload; the cancellation token is passed through to the
            /// client call unchanged.
            /// </summary>
            public async Task ExecuteAsync(string repositoryId, Guid packageId, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken))
            {
                var request = new AcknowledgeIncomingPackageRequest
                {
                    IncomingPackage = new IncomingPackage
                    {
                        Id = packageId
                    }
                };

                // ConfigureAwait(false) lets the rest of the method resume without returning to
                // the caller's synchronization context.
                await ExecuteAsync(repositoryId, request, authenticationToken, cancellationToken).ConfigureAwait(false);
            }
            public async Task ExecuteAsync(string repositoryId, IncomingPackage package, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken))
            {
                var request = new AcknowledgeIncomingPackageRequest { IncomingPackage = package };

                await ExecuteAsync(repositoryId, request, authenticationToken, cancellationToken).ConfigureAwait(false);
            }

            private readonly WSGSharp.Client m_client;

            /// <summary>
            /// Runs the operation through Create, with a selector that names only the package Id,
            /// so no other package fields are picked out for the request.
            /// </summary>
            private void Execute(string repositoryId, AcknowledgeIncomingPackageRequest request, string authenticationToken)
            {
                m_client.Create(request, x => x.IncomingPackage.Id, repositoryId, authenticationToken);
            }

            /// <summary>
            /// Runs the operation through AsyncOperationExecuteAsync with the same Id selector and
            /// null for its fifth argument.
            /// </summary>
            private async Task ExecuteAsync(string repositoryId, AcknowledgeIncomingPackageRequest request, string authenticationToken, System.Threading.CancellationToken cancellationToken)
            {
                await m_client.AsyncOperationExecuteAsync(repositoryId, request, x => x.IncomingPackage.Id, authenticationToken, null, cancellationToken).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Adds reviewers to item responses of an incoming package. Its EcClassName constant
        /// matches the name "AddAdditionalReviewers" registered for this type in the constructor.
        /// Item responses, participants and the response object are all sent as Input relations,
        /// while the due date, the reminder day count and the message are plain properties.
        /// </summary>
        private class AddAdditionalReviewersRequest : IOperationRequest
        {
            internal const string EcClassName = "AddAdditionalReviewers";

            [RelatedClass("AddAdditionalReviewers_IPItemResp", "IPItemResp", WSGSharp.Direction.Input)]
            public ICollection<IncomingPackageItemResponse> ItemResponses { get; set; }
            public DateTime ResponseDueDate { get; set; }
            public int ResponseDueReminderDaysCount { get; set; }
            public string Message { get; set; }
            [RelatedClass("AddAdditionalReviewers_ProjParticipant", "ProjParticipant", WSGSharp.Direction.Input)]
            public ICollection<ProjectParticipant> Participants { get; set; }
            [RelatedClass("AddAdditionalReviewers_Resp", "AddAdditionalReviewersResp", WSGSharp.Direction.Input)]
            public AddAdditionalReviewersResponse Response { get; set; }
        }

        /// <summary>
        /// Carries no properties; it is the class at the end of the "AddAdditionalReviewers_Resp"
        /// relation.
        /// </summary>
        public sealed class AddAdditionalReviewersResponse
        {
        }

        /// <summary>
        /// Same inputs as AddAdditionalReviewersRequest, except that reviewers are a plain
        /// collection of ResponseReviewer values with no RelatedClass attribute, in place of
        /// related ProjectParticipant objects. Its response relation points at the same related
        /// class name, "AddAdditionalReviewersResp", that the first version uses.
        /// </summary>
        private class AddAdditionalReviewersV2Request : IOperationRequest
        {
            internal const string EcClassName = "AddAdditionalReviewersV2";

            [RelatedClass("AddAdditionalReviewersV2_IPItemResp", "IPItemResp", WSGSharp.Direction.Input)]
            public ICollection<IncomingPackageItemResponse> ItemResponses { get; set; }
            public ICollection<ResponseReviewer> Reviewers { get; set; }
            public DateTime ResponseDueDate { get; set; }
            public int ResponseDueReminderDaysCount { get; set; }
            public string Message { get; set; }
            [RelatedClass("AddAdditionalReviewersV2_Resp", "AddAdditionalReviewersResp", WSGSharp.Direction.Input)]
            public AddAdditionalReviewersV2Response Response { get; set; }
        }

        /// <summary>
        /// Names a reviewer by participant id, with an optional consolidator participant; null
        /// means no consolidator is given.
        /// </summary>
        public class ResponseReviewer
        {
            public Guid ParticipantId { get; set; }
            public Guid? ConsolidatorParticipantId { get; set; }
        }

        public sealed class AddAdditionalReviewersV2Response
        {
        }

        /// <summary>
        /// Adds advisors to one RFI question recipient answer, which is sent as a relation along
        /// with the chosen participants. The due date, the reminder day count and the message are
        /// plain properties.
        /// </summary>
        private class AddAnswerAdvisorsRequest : IOperationRequest
        {
            internal const string EcClassName = "AddAnswerAdvisors";

            [RelatedClass("AddAnswerAdvisors_IncRFIQstnRcpntAnswr", "IncRFIQstnRcpntAnswr", WSGSharp.Direction.Input)]
            public IncomingRfiQuestionRecipientAnswer RecipientAnswer { get; set; }
            public DateTime AnswerDueDate { get; set; }
            public int AnswerDueReminderDaysCount { get; set; }
            public string Message { get; set; }
            [RelatedClass("AddAnswerAdvisors_ProjParticipant", "ProjParticipant", WSGSharp.Direction.Input)]
            public ICollection<ProjectParticipant> Participants { get; set; }
        }

        /// <summary>
        /// Unlike AddAnswerAdvisorsRequest, refers to the answer by id only and lists advisors as
        /// plain RfiAdvisor values, with no RelatedClass relations at all.
        /// </summary>
        private class AddAnswerAdvisorsV2Request : IOperationRequest
        {
            internal const string EcClassName = "AddAnswerAdvisorsV2";

            public Guid RecipientAnswerId { get; set; }
            public DateTime AnswerDueDate { get; set; }
            public int AnswerDueReminderDaysCount { get; set; }
            public string Message { get; set; }
            public ICollection<RfiAdvisor> Advisors { get; set; }
        }

        /// <summary>
        /// Same shape as ResponseReviewer: a participant id plus an optional consolidator id, where
        /// null means none.
        /// </summary>
        public class RfiAdvisor
        {
            public Guid ParticipantId { get; set; }
            public Guid? ConsolidatorParticipantId { get; set; }
        }

        /// <summary>
        /// Names the outgoing package, the compressed file and the package folder as three separate
        /// Input relations; no plain properties are sent.
        /// </summary>
        private class AddExtractedFilesToPackageRequest : IOperationRequest
        {
            [RelatedClass("AddExtractedFilesToPackage_OP", "OP", WSGSharp.Direction.Input)]
            public OutgoingPackage Package { get; set; }
            [RelatedClass("AddExtractedFilesToPackage_File", "File", WSGSharp.Direction.Input)]
            public File CompressedFile { get; set; }
            [RelatedClass("AddExtractedFilesToPackage_OPFld", "OPFld", WSGSharp.Direction.Input)]
            public OutgoingPackageFolder Folder { get; set; }
        }

        /// <summary>
        /// Covers outgoing and incoming packages in one request. UnArchive chooses the direction of
        /// the operation, and the result comes back through the related ArchiveResponse.
        /// </summary>
        private class ArchiveRequest : IOperationRequest
        {
            [RelatedClass("ArchiveReq_OP", "OP", WSGSharp.Direction.Input)]
            public ICollection<OutgoingPackage> OutgoingPackages { get; set; }
            [RelatedClass("ArchiveReq_IP", "IP", WSGSharp.Direction.Input)]
            public ICollection<IncomingPackage> IncomingPackages { get; set; }
            [RelatedClass("ArchiveReq_Resp", "ArchiveResp", WSGSharp.Direction.Input)]
            public ArchiveResponse Response { get; set; }
            public bool UnArchive { get; set; }
        }

        /// <summary>
        /// Holds the outgoing and incoming package collections returned for an archive request. It
        /// is registered separately as "ArchiveResp", and since it does not implement
        /// IOperationRequest it gets no AsyncOp wrapper.
        /// </summary>
        public class ArchiveResponse
        {
            [RelatedClass("ArchiveResp_OP", "OP", WSGSharp.Direction.Input)]
            public ICollection<OutgoingPackage> OutgoingPackages { get; set; }
            [RelatedClass("ArchiveResp_IP", "IP", WSGSharp.Direction.Input)]
            public ICollection<IncomingPackage> IncomingPackages { get; set; }
        }

        /// <summary>
        /// Identifies the answer whose review request is cancelled by its id alone.
        /// </summary>
        private class CancelAnswerReviewRequestRequest : IOperationRequest
        {
            public Guid AnswerId { get; set; }
        }

        /// <summary>
        /// Unlike the acknowledge class, its constructor is internal, so instances are created only
        /// from within this assembly.
        /// </summary>
        public sealed class CancelAnswerReviewRequestOperationClass : ICancelAnswerReviewRequestOperationClass
        {
            private readonly WSGSharp.Client m_client;

            internal CancelAnswerReviewRequestOperationClass(WSGSharp.Client client)
            {
                m_client = client;
            }

            public void Execute(string repositoryId, Guid answerId, string authenticationToken = null)
            {
                var request = new CancelAnswerReviewRequestRequest { AnswerId = answerId };

                // The blocking call uses a Create overload without a property selector. The async
                // call below passes an anonymous selector naming AnswerId.
                m_client.Create(request,
                                repositoryId,
                                authenticationToken);
            }

            public async Task ExecuteAsync(string repositoryId, Guid answerId, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken))
            {
                var request = new CancelAnswerReviewRequestRequest { AnswerId = answerId };

                await m_client.AsyncOperationExecuteAsync(repositoryId, request, x => new { x.AnswerId }, authenticationToken, null, cancellationToken).ConfigureAwait(false);
            }
        }

        /// <summary>
        /// Identifies the extraction to cancel by a package id and a file id, both plain Guid
        /// properties with no relations.
        /// </summary>
        private class CancelExtractRequest : IOperationRequest
        {
            public Guid PackageId { get; set; }
            public Guid FileId { get; set; }
        }

        /// <summary>
        /// Asks about extracted files added to a package from a compressed file, optionally
        /// narrowed by PersonUri and by AfterDate; a null AfterDate sets no date bound. Results
        /// arrive through the related CheckAddedExtractedFilesToPackageResponse.
        /// </summary>
        private class CheckAddedExtractedFilesToPackageRequest : IOperationRequest
        {
            [RelatedClass("CheckAddedExtractedFilesToPackage_OP", "OP", WSGSharp.Direction.Input)]
            public OutgoingPackage Package { get; set; }
            [RelatedClass("CheckAddedExtractedFilesToPackage_File", "File", WSGSharp.Direction.Input)]
            public File CompressedFile { get; set; }
            public string PersonUri { get; set; }
            public DateTime? AfterDate { get; set; }
            [RelatedClass("CheckAddedExtractedFilesToPackage_Resp", "CheckAddedExtractedFilesToPackageResp", WSGSharp.Direction.Input)]
            public CheckAddedExtractedFilesToPackageResponse Response { get; set; }
        }

        public partial class CheckAddedExtractedFilesToPackageResponse
        {
            /// <summary>
            /// One Info entry for each status reported.
            /// </summary>
            public ICollection<Info> Statuses { get; set; }

            public partial class Info
            {
                /// <summary>
                /// Each status entry has an extractor state, a message, two error identifiers and a
                /// timestamp with its UTC offset, so entries from different time zones can be
                /// ordered.
                /// </summary>
                public ExtractorStatus Status { get; set; }
                public string Message { get; set; }
                public string PwdmErrorId { get; set; }
                public DateTimeOffset TimeStamp { get; set; }
                public string LogErrorId { get; set; }
            }
        }
    }
}
