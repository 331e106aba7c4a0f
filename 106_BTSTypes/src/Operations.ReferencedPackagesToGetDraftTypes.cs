/*
 * Declares the request and response shapes for a set of server operations, plus small operation
 * classes that send some of them through a WSGSharp `Client`. Request types implement
 * `IOperationRequest` and point at their response type through a `RelatedClass` attribute on a
 * `Response` property. Where an `EcClassName` constant is given, it equals the second
 * `RelatedClass` argument used to reach that class, and relationship names begin with the owning
 * class name followed by an underscore. The operation classes build a request from plain arguments
 * and pass it to `Client.Create` or `CreateAsync`. They then read the wanted value from the
 * `Response` of the returned request object, so a request must be fully formed before that call.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

using WSGSharp;
using Newtonsoft.Json;

using BRIRIBEX.Model.Enum;

namespace BTSTypes
{
    public partial class Operations : IOperations
    {
        public partial class ReferencedPackages
        {
            /// <summary>
            /// The list of draft packages and the project they belong to; the collection is not
            /// initialized here, so it stays null until set.
            /// </summary>
            public ICollection<Objects.DraftPackageListItem> DraftPackages { get; set; }
            public Guid ProjectId { get; set; }
        }

        /// <summary>
        /// One table row of six named cells. Each cell holds a colour and a list of lines, and each
        /// line is a list of decorated strings, so rendered text is nested four levels deep: row,
        /// cell, line, string.
        /// </summary>
        public class ReferencedPackage
        {
            public ReferencedPackageCell Subject { get; set; }
            public ReferencedPackageCell Classification { get; set; }
            public ReferencedPackageCell Created { get; set; }
            public ReferencedPackageCell Purpose { get; set; }
            public ReferencedPackageCell Status { get; set; }
            public ReferencedPackageCell Progress { get; set; }
        }

        /// <summary>
        /// `CellColor` applies to the whole cell, while each `DecoratedString` inside can carry its
        /// own `Color`, so the two can differ.
        /// </summary>
        public class ReferencedPackageCell
        {
            public string CellColor { get; set;}
            public ICollection<CellLine> Content { get; set; }
        }

        public class CellLine
        {
            public ICollection<DecoratedString> Line { get; set; }
        }

        /// <summary>
        /// One formatted run of text: its value, an optional hyperlink, and styling kept as plain
        /// strings with no parsing or checks here.
        /// </summary>
        public class DecoratedString
        {
            public string Value { get; set; }
            public string Hyperlink { get; set; }
            public string Color { get; set; }
            public string Font { get; set; }
            public string Size { get; set; }
        }

        /// <summary>
        /// Forwards an incoming RFI. `IncomingPackageRfi` is the input, and `Response` links to a
        /// response that exposes the resulting outgoing RFI.
        /// </summary>
        private class ForwardIncomingRfiRequest : IOperationRequest
        {
            internal const string EcClassName = "ForwardIncomingRfi";

            [RelatedClass("ForwardIncomingRfi_IncRfi", "IncRfi")]
            public IncomingRFI IncomingPackageRfi { get; set; }

            [RelatedClass("ForwardIncomingRfi_Resp", "ForwardIncomingRfiResp")]
            public ForwardIncomingRfiResponse Response { get; set; }
        }

        /// <summary>
        /// The `EcClassName` here is the same string as the second argument of the `RelatedClass`
        /// attribute on `ForwardIncomingRfiRequest.Response`, which ties the request to this class.
        /// </summary>
        private class ForwardIncomingRfiResponse
        {
            internal const string EcClassName = "ForwardIncomingRfiResp";

            [RelatedClass("ForwardIncomingRfiResp_OutRFI", "OutRFI")]
            public OutgoingRFI OutgoingPackageRfi { get; set; }
        }

        /// <summary>
        /// Carries the generated spreadsheet back as a `File` reached through the
        /// `GenerateAttributeTemplateXlsResp_File` relationship.
        /// </summary>
        private class GenerateAttributeTemplateXlsResponse
        {
            [RelatedClass("GenerateAttributeTemplateXlsResp_File", "File")]
            public File File { get; set; }
        }

        private class GenerateAttributeTemplateXlsRequest : IOperationRequest
        {
            [RelatedClass("GenerateAttributeTemplateXls_Resp", "GenerateAttributeTemplateXlsResp")]
            public GenerateAttributeTemplateXlsResponse Response { get; set; }

            [RelatedClass("GenerateAttributeTemplateXls_Proj", "Proj")]
            public Project Project { get; set; }

            [RelatedClass("GenerateAttributeTemplateXls_OP", "OP")]
            public OutgoingPackage Package { get; set; }

            /// <summary>
            /// A plain integer with no `RelatedClass` attribute, unlike the three linked objects
            /// around it, so it travels as a value on the request itself.
            /// </summary>
            public int AttributeTemplateIndex { get; set; }
        }

        /// <summary>
        /// Holds only the target outgoing package and has no `Response` property, so callers get
        /// nothing back through this type.
        /// </summary>
        private class GenerateCoverLetterOperation : IOperationRequest
        {
            [RelatedClass("GenerateCoverLetter_OP", "OP")]
            public OutgoingPackage Package { get; set; }
        }

        private class GenerateDxMTemplateXlsResponse
        {
            [RelatedClass("GenerateDxMTemplateXlsResp_File", "File")]
            public File File { get; set; }
        }

        /// <summary>
        /// Has no input fields at all; the request exists only to link to the response that carries
        /// the generated `File`.
        /// </summary>
        private class GenerateDxMTemplateXlsRequest : IOperationRequest
        {
            [RelatedClass("GenerateDxMTemplateXls_Resp", "GenerateDxMTemplateXlsResp")]
            public GenerateDxMTemplateXlsResponse Response { get; set; }
        }

        public class GenerateNotificationOperationResponse
        {
            public string From { get; set; }
            public string Author { get; set; }
            public string Subject { get; set; }
            public string Body { get; set; }

            /// <summary>
            /// `Body` is left out and each null field becomes empty, so From "a", Author null and
            /// Subject "s" give "From: a; Author: ; Subject: s;".
            /// </summary>
            public override string ToString()
            {
                return string.Format("From: {0}; Author: {1}; Subject: {2};", From ?? string.Empty, Author ?? string.Empty, Subject ?? string.Empty);
            }
        }

        /// <summary>
        /// Identifies which notification to build: its type, the package and participant `Guid`s,
        /// and free-form extra data as a string.
        /// </summary>
        public class GenerateNotificationTicket
        {
            public NotificationType NotificationType { get; set; }
            public Guid Package { get; set; }
            public Guid Participant { get; set; }
            public string AdditionalData { get; set; }
        }

        private class GenerateNotificationOperationRequest : IOperationRequest
        {
            [RelatedClass("GenerateNotification_Resp", "GenerateNotificationResp")]
            public GenerateNotificationOperationResponse Response { get; set; }

            public string EncryptedTicket { get; set; }
            public GenerateNotificationTicket Ticket { get; set; }
        }

        public class GeneratePackagesInfoXlsResponse
        {
            public string FileUrl { get; set; }
            public string FileName { get; set; }
        }

        private class GeneratePackagesInfoXlsRequest : IOperationRequest
        {
            /// <summary>
            /// Starts both package lists empty so callers can `Add` to them without a null check;
            /// the two filters stay null.
            /// </summary>
            public GeneratePackagesInfoXlsRequest()
            {
                IncomingPackages = new List<GuidBox>();
                OutgoingPackages = new List<GuidBox>();
            }

            /// <summary>
            /// Wraps a single `Guid` in an object with a `Guid` property, so each list entry is
            /// sent as an object rather than a bare value.
            /// </summary>
            public class GuidBox
            {
                public Guid Guid { get; set; }
            }

            public ICollection<GuidBox> IncomingPackages { get; set; }
            public ICollection<GuidBox> OutgoingPackages { get; set; }
            /// <summary>
            /// Nullable, so null means no filter was chosen for that direction, as distinct from
            /// any `PackagesFilter` value.
            /// </summary>
            public PackagesFilter? IncomingPackagesFilter { get; set; }
            public PackagesFilter? OutgoingPackagesFilter { get; set; }

            [RelatedClass("GeneratePackagesInfoXls_Resp", "GeneratePackagesInfoXlsResp")]
            public GeneratePackagesInfoXlsResponse Response { get; set; }
        }

        /// <summary>
        /// Public, unlike most requests here. `PackageId` and `ItemId` are nullable, so a link can
        /// be asked for at project level with neither set.
        /// </summary>
        public class GeneratePweLinkRequest : IOperationRequest
        {
            public Guid ProjectId { get; set; }

            public PweLinkType LinkType { get; set; }

            public Guid? PackageId { get; set; }
            public NavigationPackage Package { get; set; }

            public Guid? ItemId { get; set; }

            [RelatedClass("GeneratePweLink_Resp", "GeneratePweLinkResp")]
            public GeneratePweLinkResponse Response { get; set; }
        }

        public class GeneratePweLinkResponse
        {
            public string Link { get; set; }
        }

        private class GenerateRfiReportRequest : IOperationRequest
        {
            /// <summary>
            /// The `IReadOnlyCollection&lt;Guid&gt;` properties are given empty `List&lt;Guid&gt;`
            /// instances, so they are empty rather than null when nothing is assigned.
            /// </summary>
            public GenerateRfiReportRequest()
            {
                IncomingRfis = new List<Guid>();
                OutgoingRfis = new List<Guid>();
            }

            public IReadOnlyCollection<Guid> IncomingRfis { get; set; }
            public IReadOnlyCollection<Guid> OutgoingRfis { get; set; }

            [RelatedClass("GenerateRfiReport_Resp", "GenerateRfiReportResp")]
            public GenerateRfiReportResponse Response { get; set; }
        }

        public class GenerateRfiReportResponse
        {
            public string FileUrl { get; set; }
            public string FileName { get; set; }
        }

        private class GetAcceptInviteDefaultProjectRequest : IOperationRequest
        {
            [RelatedClass("GetAcceptInviteDefaultProject_Resp", "GetAcceptInviteDefaultProjectResp")]
            public GetAcceptInviteDefaultProjectResponse Response { get; set; }

            public Guid InvitationId { get; set; }
        }

        public class GetAcceptInviteDefaultProjectResponse
        {
            public string ProjectUri { get; set; }
            public string ProjectName { get; set; }
        }

        private class GetAllExistingProjectRepositoryIdsRequest : IOperationRequest
        {
            [RelatedClass("GetAllPrjGuids_Resp", "GetAllPrjGuidsResp")]
            public GetAllExistingProjectRepositoryIdsResponse Response { get; set; }
        }

        public class GetAllExistingProjectRepositoryIdsResponse
        {
            /// <summary>
            /// The repository ids arrive as a single string inside a nested wrapper object, not as
            /// a list.
            /// </summary>
            public RepositoryCollection Collection { get; set; }

            public class RepositoryCollection
            {
                public string RepositoryIds { get; set; }
            }
        }

        private class GetAllOwnedProjectsRequest : IOperationRequest
        {
            [RelatedClass("GetOwnedProjs_Resp", "GetOwnedProjsResp")]
            public GetAllOwnedProjectsResponse Response { get; set; }
        }

        public class GetAllOwnedProjectsResponse
        {
            /// <summary>
            /// Starts `Projects` as an empty list. Inside this class `Project` resolves to the
            /// nested sealed type below, not to the outer `Project` used by other requests.
            /// </summary>
            public GetAllOwnedProjectsResponse()
            {
                Projects = new List<Project>();
            }

            public ICollection<Project> Projects { get; set; }

            public sealed class Project
            {
                /// <summary>
                /// The manager and controller wrappers are created non-null, but their `Account`
                /// and both stats objects stay null until filled.
                /// </summary>
                public Project()
                {
                    ProjectManager = new ProjectPartiticant();
                    DocumentController = new ProjectPartiticant();
                }

                public Guid Id { get; set; }

                public string Uri { get; set; }

                public string BentleyConnectKey { get; set; }

                public string Name { get; set; }

                public bool IsEnabled { get; set; }

                public bool IsDeleted { get; set; }

                public string Code { get; set; }

                public ProjectPartiticant ProjectManager { get; set; }

                public ProjectPartiticant DocumentController { get; set; }

                public ProjectOutgoingPackageStats OutStats { get; set; }

                public ProjectIncomingPackageStats InStats { get; set; }
            }

            /// <summary>
            /// Outgoing stats add due and overdue counts for drafts; the incoming stats below have
            /// only the plain due and overdue counts.
            /// </summary>
            public sealed class ProjectOutgoingPackageStats
            {
                public Guid Id { get; set; }

                public int DueCount { get; set; }

                public int OverdueCount { get; set; }

                public int DraftsDueCount { get; set; }

                public int DraftsOverdueCount { get; set; }
            }

            public sealed class ProjectIncomingPackageStats
            {
                public Guid Id { get; set; }

                public int DueCount { get; set; }

                public int OverdueCount { get; set; }
            }

            public sealed class ProjectPartiticant
            {
                public Account Account { get; set; }
            }

            public sealed class Account
            {
                public string Name { get; set; }

                public string Surname { get; set; }

                public string Email { get; set; }

                public string OrganizationUri { get; set; }
            }
        }

        public class AssetWiseConfiguration
        {
            public string GatewayURL { get; set; }
            public string PortalURL { get; set; }
            public bool IsEnabled { get; set; }
            public bool IsPortalClassic { get; set; }
        }

        public class GetAssetWiseConfigurationsResponse
        {
            public GetAssetWiseConfigurationsResponse()
            {
                Configurations = new List<AssetWiseConfiguration>();
            }

            public ICollection<AssetWiseConfiguration> Configurations { get; set; }
        }

        /// <summary>
        /// Selects whose AssetWise settings are returned by pairing an entity id with its entity
        /// type.
        /// </summary>
        public class GetAssetWiseConfigurationsRequest : IOperationRequest
        {
            /// <summary>
            /// Gets or sets the identifier of the entity (project, organization).
            /// </summary>
            public Guid EntityId { get; set; }

            /// <summary>
            /// Gets or sets the type of entity (Project, Organization).
            /// </summary>
            public AssetWiseConfigurationEntityType EntityType { get; set; }

            [RelatedClass("GetAssetWiseConfigurations_Resp", "GetAssetWiseConfigurationsResp")]
            public GetAssetWiseConfigurationsResponse Response { get; set; }
        }

        private class GetAuditRequest : IOperationRequest
        {
            /// <summary>
            /// Gets or sets the identifier of the audited entity (project, organization).
            /// </summary>
            public Guid AuditedEntityId { get; set; }

            [RelatedClass("GetAudit_Resp", "GetAuditResp")]
            public GetAuditResponse Response { get; set; }
        }

        public class GetAuditResponse
        {
            /// <summary>
            /// Has no constructor, unlike the other list-bearing responses here, so `Records` is
            /// null until assigned.
            /// </summary>
            public ICollection<AuditRecord> Records { get; set; }

            /// <summary>
            /// `ProjectInfo` and `UserInfo` use the nested `Project` and `User` types declared in
            /// this class, which hide any outer types of the same name.
            /// </summary>
            public class AuditRecord
            {
                public DateTime Time { get; set; }

                public Guid ProjectId { get; set; }
                public Guid AuditedEntityId { get; set; }
                public AuditedEntityType AuditedEntityType { get; set; }

                public User UserInfo { get; set; }
                public Project ProjectInfo { get; set; }

                public AuditOperationType OperationType { get; set; }
                public string OperationDataType { get; set; }
                public string OperationData { get; set; }
            }

            public class User
            {
                public UserType UserType { get; set; }

                /// <summary>
                /// With `NullValueHandling.Ignore`, Newtonsoft.Json leaves this property out of the
                /// output when it is null; `UserType` has no such setting and is always written.
                /// </summary>
                [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
                public string UserUri { get; set; }
                [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
                public string Email { get; set; }
                [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
                public string FirstName { get; set; }
                [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
                public string LastName { get; set; }

                [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
                public Organization Organization { get; set; }
                [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
                public Project Project { get; set; }
            }

            /// <summary>
            /// The audit view of a project: its URI, name and code, with the owning organization
            /// left out of JSON when null.
            /// </summary>
            public class Project
            {
                public string ProjectUri { get; set; }
                public string Name { get; set; }
                public string Code { get; set; }
                [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
                public Organization Organization { get; set; }
            }

            public class Organization
            {
                public string OrganizationUri { get; set; }
                public string Name { get; set; }
            }
        }

        private class GetClientAnnouncementRequest : IOperationRequest
        {
            [RelatedClass("GetClientAnnouncement_Resp", "GetClientAnnouncementResp")]
            public GetClientAnnouncementResponse Response { get; set; }

            public Guid ProjectId { get; set; }
        }

        public class GetClientAnnouncementResponse
        {
            /// <summary>
            /// Gets or sets number of times system message on access must be displayed
            /// </summary>
            public int DisplayMessageOnAccessPeriod { get; set; }

            /// <summary>
            /// Gets or sets URI to system message on access
            /// </summary>
            public string DisplayMessageOnAccessUri { get; set; }

            /// <summary>
            /// Gets or sets number of times system message about project settings should be displayed
            /// </summary>
            public int DisplayMessageInSettingsPeriod { get; set; }

            /// <summary>
            /// Gets or sets URI to system message about project settings.
            /// </summary>
            public string DisplayMessageInSettingsUri { get; set; }
        }

        /// <summary>
        /// Holds the file returned for a correspondence answer through the
        /// `GetCorrespondenceAnswerFileResp_File` relationship.
        /// </summary>
        private sealed class GetCorrespondenceAnswerFileResponse
        {
            [RelatedClass("GetCorrespondenceAnswerFileResp_File", "File")]
            public File File { get; set; }
        }

        private sealed class GetCorrespondenceAnswerFileRequest : IOperationRequest
        {
            public Guid FileId { get; set; }

            [RelatedClass("GetCorrespondenceAnswerFile_Resp", "GetCorrespondenceAnswerFileResp")]
            public GetCorrespondenceAnswerFileResponse Response { get; set; }
        }

        /// <summary>
        /// Fetches a correspondence answer file by id through the client passed to the constructor.
        /// </summary>
        public sealed class GetCorrespondenceAnswerFileOperationClass : IGetCorrespondenceAnswerFileOperationClass
        {
            public GetCorrespondenceAnswerFileOperationClass(Client client)
            {
                m_client = client;
            }

            /// <summary>
            /// Wraps the `fileId` in a new request and hands it to the private overload.
            /// </summary>
            public File Execute(string repositoryId, Guid fileId, string authenticationToken = null)
            {
                return Execute(repositoryId, new GetCorrespondenceAnswerFileRequest { FileId = fileId }, authenticationToken);
            }

            private File Execute(string repositoryId, GetCorrespondenceAnswerFileRequest request, string authenticationToken = null)
            {
                // The first selector names `FileId` on the request and the second names the
                // `Response.File` path. The file is then read from the returned request, so this
                // throws if the server leaves `Response` null.
                return m_client.Create<GetCorrespondenceAnswerFileRequest>(request, x => x.FileId, x => x.Response.File, repositoryId, authenticationToken, true)
                    .Response.File;
            }

            /// <summary>
            /// Set once in the constructor and shared by every call on this instance.
            /// </summary>
            private readonly Client m_client;
        }

        private sealed class GetCorrespondenceQuestionFileResponse
        {
            [RelatedClass("GetCorrespondenceQuestionFileResp_File", "File")]
            public File File { get; set; }
        }
        
        private sealed class GetCorrespondenceQuestionFileRequest : IOperationRequest
        {
            public Guid FileId { get; set; }

            [RelatedClass("GetCorrespondenceQuestionFile_Resp", "GetCorrespondenceQuestionFileResp")]
            public GetCorrespondenceQuestionFileResponse Response { get; set; }
        }

        /// <summary>
        /// Works the same way as the answer-file class, but its request and response types use the
        /// question-file relationship names.
        /// </summary>
        public sealed class GetCorrespondenceQuestionFileOperationClass : IGetCorrespondenceQuestionFileOperationClass
        {
            public GetCorrespondenceQuestionFileOperationClass(Client client)
            {
                m_client = client;
            }

            public File Execute(string repositoryId, Guid fileId, string authenticationToken = null)
            {
                return Execute(repositoryId, new GetCorrespondenceQuestionFileRequest { FileId = fileId }, authenticationToken);
            }

            private File Execute(string repositoryId, GetCorrespondenceQuestionFileRequest request, string authenticationToken = null)
            {
                return m_client.Create<GetCorrespondenceQuestionFileRequest>(request, x => x.FileId, x => x.Response.File, repositoryId, authenticationToken, true)
                    .Response.File;
            }

            private readonly Client m_client;
        }

        /// <summary>
        /// Default notification content for one notification type within a project.
        /// </summary>
        public class DefaultNotificationSetting
        {
            public string Body { get; set; }
            public string Footer { get; set; }
            public string SenderMail { get; set; }
            public string SenderName { get; set; }
            public string Subject { get; set; }
            public NotificationType Type { get; set; }
            public Guid ProjectId { get; set; }
        }

        /// <summary>
        /// `NotificationTypes` has no initializer, so the caller must assign it before sending.
        /// </summary>
        private class GetDefaultNotificationSettingsOperationRequest : IOperationRequest
        {
            /// <summary>
            /// Gets or sets required notification type(s).
            /// </summary>
            public ICollection<EnumBox> NotificationTypes { get; set; }

            /// <summary>
            /// Gets or sets response property.
            /// </summary>
            [RelatedClass("GetDefaultNotificationSettings_Resp", "GetDefaultNotificationSettingsResp")]
            public GetDefaultNotificationSettingsOperationResponse Response { get; set; }

            /// <summary>
            /// Boxes one `NotificationType` as an object with an `EnumValue` property, in the same
            /// way that `GuidBox` wraps a `Guid`.
            /// </summary>
            public class EnumBox
            {
                /// <summary>
                /// Gets or sets system field value
                /// </summary>
                public NotificationType EnumValue { get; set; }
            }
        }

        private class GetDefaultNotificationSettingsOperationResponse
        {
            /// <summary>
            /// Starts the settings list empty rather than null.
            /// </summary>
            public GetDefaultNotificationSettingsOperationResponse()
            {
                NotificationSettings = new List<DefaultNotificationSetting>();
            }

            /// <summary>
            /// Gets or sets list of notifications.
            /// </summary>
            public ICollection<DefaultNotificationSetting> NotificationSettings { get; set; }
        }

        /// <summary>
        /// Fully qualified names select the draft project and draft package types from
        /// `BTSTypes.Operation.GetDraft`.
        /// </summary>
        public class GetDraftResponse
        {
            public BTSTypes.Operation.GetDraft.DraftProjectInfo Project { get; set; }
            public BTSTypes.Operation.GetDraft.DraftInfo Package { get; set; }
        }

        private class GetDraftRequest : IOperationRequest
        {
            public Guid DraftId { get; set; }

            public Guid ProjectId { get; set; }

            [RelatedClass("GetDraft_Resp", "GetDraftResp")]
            public GetDraftResponse Response { get; set; }

            /// <summary>
            /// The optional `draftId` defaults to `new Guid()`, which is `Guid.Empty`, so the
            /// object-initializer form `new GetDraftRequest { DraftId = ... }` compiles.
            /// `ProjectId` stays empty unless set.
            /// </summary>
            public GetDraftRequest(Guid draftId = new Guid())
            {
                DraftId = draftId;
            }
        }

        public sealed partial class DraftDraftPackageOperationClass : IDraftDraftPackageOperationClass
        {
            public DraftDraftPackageOperationClass(Client client)
            {
                m_client = client;
            }

            /// <summary>
            /// Loads a draft and its project by package id, blocking until the server replies.
            /// </summary>
            public GetDraftResponse Execute(string repositoryId, Guid packageId, string authenticationToken = null)
            {
                return Execute(repositoryId, new GetDraftRequest { DraftId = packageId }, authenticationToken);
            }

            /// <summary>
            /// `ConfigureAwait(false)` keeps the continuation from returning to the caller's
            /// synchronization context.
            /// </summary>
            public async Task<GetDraftResponse> ExecuteAsync(string repositoryId, Guid packageId, string authenticationToken = null, CancellationToken cancellationToken = default(CancellationToken))
            {
                return await ExecuteAsync(repositoryId, new GetDraftRequest { DraftId = packageId }, authenticationToken, cancellationToken).ConfigureAwait(false);
            }

            private GetDraftResponse Execute(string repositoryId, GetDraftRequest request, string authenticationToken)
            {
                // The response selector lists `Response`, `Response.Package` and
                // `Response.Project` in an anonymous object so that all three paths are named for
                // the call; only `Response` is returned.
                return m_client.Create(request, x => x.DraftId, x => new { x.Response, x.Response.Package, x.Response.Project }, repositoryId, authenticationToken, true).Response;
            }

            private async Task<GetDraftResponse> ExecuteAsync(string repositoryId, GetDraftRequest request, string authenticationToken, CancellationToken cancellationToken)
            {
                // Same call as the synchronous path, with the `cancellationToken` passed on to
                // `CreateAsync`.
                return (await m_client.CreateAsync(request, x => x.DraftId, x => new { x.Response, x.Response.Package, x.Response.Project }, repositoryId, authenticationToken, true, cancellationToken).ConfigureAwait(false)).Response;
            }

            /// <summary>
            /// Set once in the constructor and shared by the synchronous and asynchronous paths.
            /// </summary>
            private readonly Client m_client;
        }
    }
}
