/*
 * Declares the request and response shapes that a client sends and reads back for server
 * operations on projects, project links, draft, incoming and outgoing packages, package audit
 * records and PDF/XFDF documents. It also declares two operation classes that run such requests.
 * Every request type declared here implements IOperationRequest, carries its inputs as plain
 * properties, and receives its result in a Response property whose RelatedClass attribute gives a
 * relation name and a class name. A caller builds a request and hands it to the client, along with
 * selectors for the inputs to send and the related instances to bring back. The caller then reads
 * the result from the request's Response. Several requests and responses create their collections
 * empty in a constructor or initializer, so a new instance reads as holding no items rather than
 * null.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Threading.Tasks;
using BTSTypes.Utilities;
using Newtonsoft.Json;
using WSGSharp;

#pragma warning disable 1591
// ReSharper disable InconsistentNaming

namespace BTSTypes
{
    public partial class Operations : IOperations
    {
        #region GetParticipants

        private class GetParticipantsResponse
        {
            /// <summary>
            /// Unlike the list in GetExistingProjectLinksResponse, this collection has no
            /// initializer, so it stays null until something assigns it.
            /// </summary>
            public ICollection<ParticipantInfo> Participants { get; set; }
        }

        /// <summary>
        /// Holds one participant as public fields, not properties; ProjectLinkId names the link
        /// that the three Can flags below refer to.
        /// </summary>
        public class ParticipantInfo
        {
            public Guid ProjectLinkId;
            public string PersonName;
            public string PersonSurname;
            public string PersonEmail;
            public string PersonRoleTitle;

            /// <summary>
            /// Participant's organization is allowed to receive packages through the project link
            /// </summary>
            public bool CanReceive;

            /// <summary>
            /// Participant's organization is allowed to issue packages through the project link
            /// </summary>
            public bool CanIssue;

            /// <summary>
            /// Participant's organization is allowed to review packages through the project link
            /// </summary>
            public bool CanReview;
        }

        /// <summary>
        /// Sends the project and the project link as related instances, not as plain values; each
        /// attribute pairs its property with a relation name and a class name.
        /// </summary>
        private class GetParticipantsRequest : IOperationRequest
        {
            [RelatedClass("GetLinkedParticipants_Proj", "Proj")]
            public Project Project { get; set; }

            [RelatedClass("GetLinkedParticipants_ProjLnkProj", "ProjLnkProj")]
            public ProjectLink ProjectLink { get; set; }

            [RelatedClass("GetLinkedParticipants_Resp", "GetLinkedParticipantsResp")]
            public GetParticipantsResponse Response { get; set; }
        }

        #endregion

        #region GetExistingProjectLinks

        private class GetExistingProjectLinksResponse
        {
            /// <summary>
            /// The setter is private and the constructor assigns an empty list, so outside code can
            /// add links but cannot replace the collection, and a new instance never reads as null.
            /// </summary>
            public ICollection<GetExistingProjectLinks_ProjectLinkData> Links { get; private set; }

            public GetExistingProjectLinksResponse()
            {
                Links = new List<GetExistingProjectLinks_ProjectLinkData>();
            }
        }

        /// <summary>
        /// Status uses the enum from BRIRIBEX.Model.Enum and LastModified is a DateTime; every
        /// other member is a string, including the keys and site ids.
        /// </summary>
        public class GetExistingProjectLinks_ProjectLinkData
        {
            public string InviteId { get; set; }
            public string InviterBentleyConnectKey { get; set; }
            public string LinkedBentleyConnectKey { get; set; }
            public string InviterUltimateSiteId { get; set; }
            public string LinkedUltimateSiteId { get; set; }
            public string InviterUltimateSiteRefId { get; set; }
            public string LinkedUltimateSiteRefId { get; set; }
            public string ProjectName { get; set; }
            public string OrganizationName { get; set; }
            public string RecipientsEmail { get; set; }
            public string SenderEmail { get; set; }
            public string SenderFirstName { get; set; }
            public string SenderLastName { get; set; }
            public string AcceptedByFirstName { get; set; }
            public string AcceptedByLastName { get; set; }
            public string AcceptedByEmail { get; set; }
            public string AcceptedByOrganizationName { get; set; }
            public BRIRIBEX.Model.Enum.ProjectLinkStatus Status { get; set; }
            public DateTime LastModified { get; set; }
        }

        private class GetExistingProjectLinksRequest : IOperationRequest
        {
            public string ProjectBentleyConnectKey { get; set; }
            /// <summary>
            /// Take is a non-nullable Int32, so a request that never sets it holds 0.
            /// </summary>
            public Int32 Take { get; set; }

            [RelatedClass("GetProjLinks_Resp", "GetProjLinksResp")]
            public GetExistingProjectLinksResponse Response { get; set; }
        }

        #endregion

        #region GetDraft

        public sealed partial class DraftDraftPackageOperationClass : IDraftDraftPackageOperationClass
        {
            /// <summary>
            /// Builds the draft request from the two ids and runs it through the client's
            /// asynchronous operation call. It then returns the Response that the call is expected
            /// to write onto this same request object. The await uses ConfigureAwait(false), so the
            /// rest of the method does not resume on the caller's context. Nothing here checks the
            /// Response for null before returning it.
            /// </summary>
            public async Task<GetDraftResponse> ExecuteAsync(string repositoryId, Guid draftId, Guid projectId, string authenticationToken = null, CancellationToken cancellationToken = default(CancellationToken))
            {
                var request = new GetDraftRequest()
                {
                    DraftId = draftId, ProjectId = projectId
                };

                // The first selector lists the inputs sent (DraftId, ProjectId); the second lists
                // what comes back: the response and its Package and Project relations. The delay
                // function returns 2^x seconds for its integer argument, so 0, 1, 2 and 3 give 1,
                // 2, 4 and 8 seconds, doubling with no cap in this code.
                await m_client.AsyncOperationExecuteAsync(
                        repositoryId,
                        request,
                        x => new
                        {
                            DraftId = x.DraftId,
                            ProjectId = x.ProjectId
                        },
                        x =>
                            new
                            {
                                Response = x.Response,
                                Package = x.Response.Package,
                                Project = x.Response.Project
                            },
                        authenticationToken,
                        x => TimeSpan.FromSeconds(Math.Pow(2, x)), cancellationToken).ConfigureAwait(false);

                return request.Response;
            }
        }

        #endregion

        #region GetDraftPackageList

                /// <summary>
                /// Asks for the draft packages of the project named by the string key;
                /// DraftPackagesIds carries ids wrapped in GuidBox, and ListFilterType is optional.
                /// </summary>
                private class GetDraftPackageListRequest : IOperationRequest
        {
            #region Constructors

            /// <summary>
            /// Starting DraftPackagesIds empty lets callers add ids without creating the list
            /// first; the public setter can still replace it, including with null.
            /// </summary>
            public GetDraftPackageListRequest()
            {
                DraftPackagesIds = new List<GuidBox>();
            }

            #endregion

            #region

            /// <summary>
            /// Wraps one Guid in an object, so the id list is a collection of objects, not bare
            /// Guids. This GuidBox is nested in this request, so it is a different type from the
            /// GuidBox classes of the incoming and outgoing list requests.
            /// </summary>
            public class GuidBox
            {
                public Guid Guid { get; set; }
            }

            #endregion

            public string ProjectBentleyConnectKey { get; set; }

            public ICollection<GuidBox> DraftPackagesIds { get; set; }

            /// <summary>
            ///     Undefined implies "filter off"
            /// </summary>
            public BRIRIBEX.Model.Enum.PackageType? ListFilterType { get; set; }

            [RelatedClass("GetDraftPackageList_Resp", "GetDraftPackageListResp")]
            public GetDraftPackageListResponse Response { get; set; }
        }

        public class GetDraftPackageListResponse
        {
            /// <summary>
            /// Packages and ProjectInfo have no initializers, so both stay null until assigned.
            /// </summary>
            public ICollection<Objects.DraftPackageListItem> Packages { get; set; }
            public Objects.DraftProjectInfo ProjectInfo { get; set; }
        }

        #endregion

        #region GetDraftPackageV2

                /// <summary>
                /// Takes the draft, template and project ids plus the template type; a Guid left
                /// unset holds Guid.Empty.
                /// </summary>
                private class GetDraftPackageV2Request : IOperationRequest
        {

            public Guid DraftId { get; set; }

            public Guid TemplateId { get; set; }

            public Guid ProjectId { get; set; }

            public TemplateType Type { get; set; }


            [RelatedClass("GetDraftPackageV2_Resp", "GetDraftPackageV2Resp")]
            public GetDraftPackageV2Response Response { get; set; }
        }

        public class GetDraftPackageV2Response
        {
            public Operation.GetDraftPackageV2.DraftInfoV2 DraftInfo { get; set; }
        }

        /// <summary>
        /// Synchronous runner for the V2 draft request; its only state is the client given to the
        /// constructor.
        /// </summary>
        public sealed class GetDraftPackageV2OperationClass : IGetDraftPackageV2OperationClass
        {
            private readonly Client m_client;

            public GetDraftPackageV2OperationClass(Client client)
            {
                m_client = client;
            }

            /// <summary>
            /// Packs the arguments into a request and delegates to the private overload; the
            /// optional token is passed on unchanged.
            /// </summary>
            public Operation.GetDraftPackageV2.DraftInfoV2 Execute(string repositoryId, System.Guid draftId, System.Guid templateId,
                System.Guid projectId, TemplateType type, string authenticationToken = null)
            {
                GetDraftPackageV2Request request = new GetDraftPackageV2Request()
                {
                    DraftId = draftId, TemplateId = templateId, ProjectId = projectId, Type = type
                };

                return Execute(repositoryId, request, authenticationToken);
            }

            private Operation.GetDraftPackageV2.DraftInfoV2 Execute(string repositoryId, Operations.GetDraftPackageV2Request request,
                string authenticationToken)
            {
                // The request variable is overwritten with Create's return value, so the result is
                // read from the object Create hands back, not from the one passed in. The first
                // selector names the four inputs; the second names the Response and its DraftInfo
                // relation to bring back.
                request = m_client.Create(
                    request,
                    x => new
                    {
                        DraftId = x.DraftId,
                        TemplateId = x.TemplateId,
                        ProjectId = x.ProjectId,
                        Type = x.Type
                    },
                    x => new
                    {
                        Response = x.Response,
                        DraftInfo = x.Response.DraftInfo
                    }
                    , repositoryId,
                    authenticationToken,
                    true);

                // Dereferences Response, so Create must return a request whose Response is filled;
                // a null Response throws NullReferenceException here.
                return request.Response.DraftInfo;
            }
        }

        #endregion

        #region GetIncomingPackageList
        /// <summary>
        /// Same layout as the draft list request, plus PackageStateFilter. PackageStateFilter is a
        /// non-nullable enum, so unlike ListFilterType it always carries a value, namely 0 if never
        /// set.
        /// </summary>
        private class GetIncomingPackageListRequest : IOperationRequest
        {
            public GetIncomingPackageListRequest()
            {
                // Starting IncomingPackagesIds empty lets callers add ids without creating the
                // list first.
                IncomingPackagesIds = new List<GuidBox>();
            }

            public string ProjectBentleyConnectKey { get; set; }

            public ICollection<GuidBox> IncomingPackagesIds { get; set; }

            /// <summary>
            ///     Undefined implies "filter off"
            /// </summary>
            public BRIRIBEX.Model.Enum.PackageType? ListFilterType { get; set; }

            public BRIRIBEX.Model.Enum.PackageStateFilterType PackageStateFilter { get; set; }

            [RelatedClass("GetIncomingPackageList_Resp", "GetIncomingPackageListResp")]
            public GetIncomingPackageListResponse Response { get; set; }


            #region

            /// <summary>
            /// Its own GuidBox, nested in this request; it cannot be mixed with the GuidBox types
            /// of the draft and outgoing list requests.
            /// </summary>
            public class GuidBox
            {
                public Guid Guid { get; set; }
            }

            #endregion
        }

        public class GetIncomingPackageListResponse
        {
            public ICollection<Objects.IncomingPackageListItem> Packages { get; set; }

            public Objects.IncomingProjectInfo ProjectInfo { get; set; }
        }
        #endregion
        #region GetIncomingPackageListV2

        /// <summary>
        /// Public, unlike the first incoming list request. It replaces the project key and id list
        /// with a PackageFilter, a sort column and direction, and a Skip count.
        /// </summary>
        public class GetIncomingPackageListV2Request : IOperationRequest
        {
            public PackageFilter Filter { get; set; }

            public SortingColumn Sort { get; set; }

            public SortingDirection Direction { get; set; }

            /// <summary>
            /// Nullable, so a Skip that was never set can be told apart from an explicit zero.
            /// </summary>
            public int? Skip { get; set; }

            [RelatedClass("GetIncomingPackageListV2_Resp", "GetIncomingPackageListV2Resp")]
            public GetIncomingPackageListV2Response Response { get; set; }
        }

        public class GetIncomingPackageListV2Response
        {
            public ICollection<Objects.IncomingPackageListV2Item> ListItems { get; set; }

            /// <summary>
            /// This is the Operations.ProjectInfo declared below, not one of the Objects project
            /// info types used by the other list responses.
            /// </summary>
            public ProjectInfo ProjectInfo { get; set; }

            public bool HasMoreResults { get; set; }
        }

        /// <summary>
        /// Minimal project info for the V2 incoming list: the project id and an IsEnabled flag.
        /// </summary>
        public class ProjectInfo
        {
            public Guid Id { get; set; }

            public bool IsEnabled { get; set; }
        }

        #endregion

        #region GetOutgoingPackage
        private class GetOutgoingPackageRequest : IOperationRequest
        {
            /// <summary>
            /// The only constructor takes the package id, so the request cannot be built without
            /// one; the public setter still allows changing it later.
            /// </summary>
            public GetOutgoingPackageRequest(Guid outgoingPackageId)
            {
                OutgoingPackageId = outgoingPackageId;
            }
            public Guid OutgoingPackageId { get; set; }

            [RelatedClass("GetOutgoingPackage_Resp", "GetOutgoingPackageResp")]
            public GetOutgoingPackageResponse Response { get; set; }
        }

        public class GetOutgoingPackageResponse
        {
            public Objects.OutgoingProjectInfo Project { get; set; }
            public Operation.GetOutgoingPackage.OutgoingPackageInfo Package { get; set; }
        }

        #endregion

        #region GetOutgoingPackageList
        /// <summary>
        /// Same layout as the incoming list request, with its own nested GuidBox and with
        /// OutgoingPackagesIds starting empty.
        /// </summary>
        private class GetOutgoingPackageListRequest : IOperationRequest
        {
            public GetOutgoingPackageListRequest()
            {
                OutgoingPackagesIds = new List<GuidBox>();
            }

            public string ProjectBentleyConnectKey { get; set; }

            public ICollection<GuidBox> OutgoingPackagesIds { get; set; }

            /// <summary>
            ///     Undefined implies "filter off"
            /// </summary>
            public BRIRIBEX.Model.Enum.PackageType? ListFilterType { get; set; }

            public BRIRIBEX.Model.Enum.PackageStateFilterType PackageStateFilter { get; set; }

            [RelatedClass("GetOutgoingPackageList_Resp", "GetOutgoingPackageListResp")]
            public GetOutgoingPackageListResponse Response { get; set; }


            #region

            public class GuidBox
            {
                public Guid Guid { get; set; }
            }

            #endregion
        }

        public class GetOutgoingPackageListResponse
        {
            public ICollection<Objects.OutgoingPackageListItem> Packages { get; set; }

            public Objects.OutgoingProjectInfo ProjectInfo { get; set; }
        }
        #endregion

        #region GetIncomingPackageV2
        private class GetIncomingPackageRequestV2 : IOperationRequest
        {
            /// <summary>
            /// As with the outgoing package request, the id must be given at construction.
            /// </summary>
            public GetIncomingPackageRequestV2(Guid incomingPackageId)
            {
                IncomingPackageId = incomingPackageId;
            }
            public Guid IncomingPackageId { get; set; }

            [RelatedClass("GetIncomingPackageV2_Resp", "GetIncomingPackageV2Resp")]
            public GetIncomingPackageResponseV2 Response { get; set; }
        }

        /// <summary>
        /// Differs from the response below only in its package type, IncomingPackageInfoV2 instead
        /// of IncomingPackageInfo; both use the same project type.
        /// </summary>
        public class GetIncomingPackageResponseV2
        {
            public Operation.GetIncomingPackage.IncomingProjectInfo Project { get; set; }
            public Operation.GetIncomingPackage.IncomingPackageInfoV2 Package { get; set; }
        }

        #endregion

        #region GetIncomingPackage
        private class GetIncomingPackageRequest : IOperationRequest
        {
            /// <summary>
            /// Same construction rule as the V2 request: the incoming package id is a required
            /// constructor argument.
            /// </summary>
            public GetIncomingPackageRequest(Guid incomingPackageId)
            {
                IncomingPackageId = incomingPackageId;
            }
            public Guid IncomingPackageId { get; set; }

            [RelatedClass("GetIncomingPackage_Resp", "GetIncomingPackageResp")]
            public GetIncomingPackageResponse Response { get; set; }
        }

        public class GetIncomingPackageResponse
        {
            public Operation.GetIncomingPackage.IncomingProjectInfo Project { get; set; }
            public Operation.GetIncomingPackage.IncomingPackageInfo Package { get; set; }
        }

        #endregion

        #region GetOrCreateProjectByBcKey

        /// <summary>
        /// Key is a non-nullable Guid, so it holds Guid.Empty if never set. HostKey is nullable and
        /// may stay null.
        /// </summary>
        private class GetOrCreateProjectByBcKeyOperationRequest : IOperationRequest
        {
            [RelatedClass("GetOrCreateProjectByBcKey_Resp", "GetOrCreateProjectByBcKeyResp")]
            public GetOrCreateProjectByBcKeyOperationResponse Response { get; set; }

            public Guid Key { get; set; }
            public Guid? HostKey { get; set; }
        }

        private class GetOrCreateProjectByBcKeyOperationResponse
        {
            /// <summary>
            /// The project comes back as a related instance inside the response, not as plain
            /// values.
            /// </summary>
            [RelatedClass("GetOrCreateProjectByBcKeyResp_Proj", "Proj")]
            public Project Project { get; set; }
        }

        #endregion

        #region GetPossibleAdditionalReviewers

        private partial class GetPossibleAdditionalReviewersResponse
        {
            /// <summary>
            /// The string is spelled differently from the C# type name, so renaming the type does
            /// not change it, and the reverse also holds.
            /// </summary>
            internal const string EcClassName = "GetPosibleAdditionalReviewersResp";
            public ICollection<GetPossibleAdditionalReviewers_ParticipantInfo> Participants { get; set; }
        }

        /// <summary>
        /// Identifies the person by a project participant id, not a project link id, and carries a
        /// per-person CanActAsAdditionReviewer flag.
        /// </summary>
        public class GetPossibleAdditionalReviewers_ParticipantInfo
        {
            public Guid ProjectParticipantId { get; set; }
            public string PersonName { get; set; }
            public string PersonSurname { get; set; }
            public string PersonEmail { get; set; }
            public string PersonRoleTitle { get; set; }
            public bool CanActAsAdditionReviewer { get; set; }
        }

        #endregion

        #region GetLinkCreatorId

        /// <summary>
        /// Public and sealed; ProjectId is a string while InviteId is a Guid.
        /// </summary>
        public sealed class GetLinkCreatorIdRequest : IOperationRequest
        {
            public string ProjectId { get; set; }

            public Guid InviteId { get; set; }

            [RelatedClass("GetLinkCreatorId_Resp", "GetLinkCreatorIdResp")]
            public GetLinkCreatorIdResponse Response { get; set; }
        }

        /// <summary>
        /// Returns the creator as two strings, an email and an account id.
        /// </summary>
        public sealed class GetLinkCreatorIdResponse
        {
            public string Email { get; set; }

            public string AccountId { get; set; }
        }

        #endregion

        #region GetLinkedProjectsInfo

        private class GetLinkedProjectsInfoResponse
        {
            public ICollection<LinkedProjectInfo> LinkedProjectsInfo { get; set; }
        }

        /// <summary>
        /// Per-link summary: the link id, a participant count and a nested UserInfo for the contact
        /// person.
        /// </summary>
        public class LinkedProjectInfo
        {
            public Guid ProjectLinkId { get; set; }

            public int ParticipantsCount { get; set; }

            public UserInfo ContactPersonInfo { get; set; }

            /// <summary>
            /// Contact details, all strings, including URIs for the user and the organization and a
            /// language code.
            /// </summary>
            public class UserInfo
            {
                public string UserUri { get; set; }

                public string Email { get; set; }

                public string FirstName { get; set; }

                public string LastName { get; set; }

                public string OrganizationUri { get; set; }

                public string OrganizationName { get; set; }

                public string LanguageISO { get; set; }
            }
        }

        /// <summary>
        /// Declares no input properties, only the Response relation.
        /// </summary>
        private class GetLinkedProjectsInfoRequest : IOperationRequest
        {
            [RelatedClass("GetLinkedProjectsInfo_Resp", "GetLinkedProjectsInfoResp")]
            public GetLinkedProjectsInfoResponse Response { get; set; }
        }

        #endregion

        #region GetPackageContentsFile
        private class GetPackageContentsFileResponse
        {
            /// <summary>
            /// The contents file comes back as a related File instance.
            /// </summary>
            [RelatedClass("GetPackageContentsFileResp_File", "File")]
            public File ContentsFile { get; set; }
        }

        private class GetPackageContentsFileRequest : IOperationRequest
        {
            public Guid PackageId { get; set; }
            /// <summary>
            /// A plain bool, so it is false when not set.
            /// </summary>
            public bool IsIncoming { get; set; }

            [RelatedClass("GetPackageContentsFile_Resp", "GetPackageContentsFileResp")]
            public GetPackageContentsFileResponse Response { get; set; }
        }
        #endregion

        #region GetPackagePdfDocuments

        public sealed class GetPackagePdfDocumentsResponse
        {
            /// <summary>
            /// Array.Empty gives a shared zero-length array, so the collection reads as empty, not
            /// null, until something is assigned. The setter can replace the whole collection.
            /// </summary>
            public GetPackagePdfDocumentsResponse()
            {
                PackagePdfDocuments = Array.Empty<PdfDocument>();
            }

            public IReadOnlyCollection<PdfDocument> PackagePdfDocuments { get; set; }

            public class PdfDocument
            {
                public string ContainerId { get; set; }

                /// <summary>
                /// Serialized under the JSON name instanceId, and Properties under properties;
                /// ContainerId has no attribute and keeps its own name.
                /// </summary>
                [JsonProperty("instanceId")]
                public string ItemId { get; set; }

                [JsonProperty("properties")]
                public PdfDocumentProperties Properties { get; set; }
            }

            public class PdfDocumentProperties
            {
                public string FileName { get; set; }

                /// <summary>
                /// A long, so sizes beyond the Int32 range fit.
                /// </summary>
                public long FileSize { get; set; }
            }
        }

        public sealed class GetPackagePdfDocumentsRequest : IOperationRequest
        {
            public string ContainerId { get; set; }
            public string ItemId { get; set; }

            /// <summary>
            /// The relation and class names given here do not match the C# type names; the two are
            /// set independently.
            /// </summary>
            [RelatedClass("GetPackagePdfXfdfItems_Resp", "GetPackagePdfXfdfItemsResp")]
            public GetPackagePdfDocumentsResponse Response { get; set; }
        }

        #endregion

        #region GetPackageAudit

        private class GetPackageAuditResponse
        {
            /// <summary>
            /// No initializer, so Records stays null until assigned.
            /// </summary>
            public ICollection<PackageAuditRecord> Records { get; set; }
        }

        /// <summary>
        /// One audit record: a timestamp, project and entity ids, entity and operation types from
        /// BRIRIBEX.Model.Enum, and user, project and operation data as strings.
        /// </summary>
        public class PackageAuditRecord
        {
            public DateTime Time { get; set; }

            public Guid ProjectId { get; set; }

            public Guid AuditedEntityId { get; set; }

            public BRIRIBEX.Model.Enum.AuditedEntityType AuditedEntityType { get; set; }

            public string UserInfo { get; set; }

            public string ProjectInfo { get; set; }

            public BRIRIBEX.Model.Enum.AuditOperationType OperationType { get; set; }

            public string OperationDataType { get; set; }

            public string OperationData { get; set; }
        }

        private class GetPackageAuditRequest : IOperationRequest
        {
            public Guid PackageId { get; set; }

            [RelatedClass("GetPackageAudit_Resp", "GetPackageAuditResp")]
            public GetPackageAuditResponse Response { get; set; }
        }

        #endregion

        #region GetPackageResponsesFile
        /// <summary>
        /// Public; it holds both a related File instance and a separate DownloadUrl typed as Uri.
        /// </summary>
        public class GetPackageResponsesFileResponse
        {
            [RelatedClass("GetPackageResponsesFileResp_File", "File")]
            public File ResponsesFile { get; set; }

            public Uri DownloadUrl { get; set; }
        }

        private class GetPackageResponsesFileRequest : IOperationRequest
        {
            public Guid PackageId { get; set; }

            [RelatedClass("GetPackageResponsesFile_Resp", "GetPackageResponsesFileResp")]
            public GetPackageResponsesFileResponse Response { get; set; }
        }

        #endregion

        #region GetPdfXfdf

        /// <summary>
        /// PdfUri and XfdfUri are plain strings, not Uri values; the two flags describe the XFDF
        /// side, and InitializationOptions carries the nested option groups.
        /// </summary>
        public sealed class GetPdfXfdfResponse
        {
            public string PdfUri { get; set; }

            public string XfdfUri { get; set; }

            public bool IsXfdfEmpty { get; set; }

            public bool CanWriteXfdf { get; set; }

            public long FileSize { get; set; }

            public string FileName { get; set; }

            public string Filename { get; set; }

            public PdfXfdfInitializationOptions InitializationOptions { get; set; }
        }

        /// <summary>
        /// Each option group is its own nested class and is serialized under the keys forms,
        /// issues, tools and userPermissions.
        /// </summary>
        public sealed class PdfXfdfInitializationOptions
        {
            [JsonProperty("forms")]
            public PdfXfdfFormOptions FormOptions { get; set; }

            [JsonProperty("issues")]
            public PdfXfdfIssueOptions IssueOptions { get; set; }

            [JsonProperty("tools")]
            public PdfXfdfToolOptions ToolOptions { get; set; }

            [JsonProperty("userPermissions")]
            public PdfXfdfUserPermissions UserPermissions { get; set; }

            public sealed class PdfXfdfIssueOptions
            {

            }

            public sealed class PdfXfdfUserPermissions
            {
                /// <summary>
                /// Serialized under the JSON key admin.
                /// </summary>
                [JsonProperty("admin")]
                public bool IsAdmin { get; set; }
            }

            public sealed class PdfXfdfFormOptions
            {
                [JsonProperty("inputValues")]
                public PdfXfdfFormInputValues InputValues { get; set; }

                /// <summary>
                /// The four values use JSON keys that begin with an underscore; the two display
                /// properties add a Name suffix that their keys do not have.
                /// </summary>
                public sealed class PdfXfdfFormInputValues
                {
                    [JsonProperty("_BackContainerUrlDisplay")]
                    public string BackContainerUrlDisplayName { get; set; }

                    [JsonProperty("_BackItemUrlDisplay")]
                    public string BackItemUrlDisplayName { get; set; }

                    [JsonProperty("_BackContainerUrl")]
                    public string BackContainerUrl { get; set; }

                    [JsonProperty("_BackItemUrl")]
                    public string BackItemUrl { get; set; }
                }
            }

            public sealed class PdfXfdfToolOptions
            {
                /// <summary>
                /// Starts as an empty List, so entries can be added directly; serialized under
                /// hiddenHeaderItems.
                /// </summary>
                [JsonProperty("hiddenHeaderItems")]
                public ICollection<string> HiddenHeaderTools { get; set; } = new List<string>();
            }
        }

        /// <summary>
        /// Public and sealed; ContainerId and ItemId are strings of the same types as the ids in
        /// PdfDocument entries from the documents request.
        /// </summary>
        public sealed class GetPdfXfdfRequest : IOperationRequest
        {
            public string ContainerId { get; set; }

            public string ItemId { get; set; }

            [RelatedClass("GetPdfXfdf_Resp", "GetPdfXfdfResp")]
            public GetPdfXfdfResponse Response { get; set; }
        }
        #endregion
    }
}
