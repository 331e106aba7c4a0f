/*
 * Declares, inside the partial Operations class, the request and reply shapes for a set of
 * repository operations and one class that runs an operation. Each request type implements
 * IOperationRequest. When a request expects a reply, the property that holds it is marked with
 * RelatedClass, so the reply is carried on the request object itself. Several reply constructors
 * start their collections as empty lists, so callers can enumerate them without a null check.
 * DelegateIncomingPackageRecipientOperationClass turns ids or entities into a request and passes
 * it to a shared Client, along with a projection that keeps only two Ids.
 */
using BRIRIBEX.Model.Enum;
using BTSTypes.Objects;
using System;
using System.Collections.Generic;
using WSGSharp;

namespace BTSTypes
{
	
	public partial class Operations
	{
		public partial class CheckAddedExtractedFilesToPackageResponse		{
			public partial class Info			{
				
				/// <summary>
				/// Nullable, so a reply that carries no such timestamp leaves it null rather than
				/// DateTime.MinValue.
				/// </summary>
				public DateTime? ErrorProcessed { get; set; }
			}
		}
		
		/// <summary>
		/// Sends two identifiers plus an optional data location; DataLocationGuid stays null when
		/// no location is given.
		/// </summary>
		private class CheckOrgDbRequest : IOperationRequest		{
			public Guid UltimateReferenceId { get; set; }
			public string UltimateSiteId { get; set; }
			public Guid? DataLocationGuid { get; set; }
			
			/// <summary>
			/// In every RelatedClass use here, the first argument is an operation-specific name
			/// joined by an underscore to a suffix, and the second argument repeats that suffix
			/// without the underscore.
			/// </summary>
			[RelatedClass("CheckOrgDb_Resp","CheckOrgDbResp")]
			public CheckOrgDbResponse Response { get; set; }
			
		}
		
		private class CheckOrgDbResponse		{
			/// <summary>
			/// Starting AccessibleDbLocations as an empty list means a reply that lists no
			/// locations still gives callers something to enumerate.
			/// </summary>
			public CheckOrgDbResponse()
			{
				
				AccessibleDbLocations = new List<GuidBox>();
			}
			public bool Exists { get; set; }
			public ICollection<GuidBox> AccessibleDbLocations { get; set; }
		}
		
		/// <summary>
		/// Identifies the project only by Key; everything else comes back in Response.
		/// </summary>
		private class CheckProjectRequest : IOperationRequest		{
			[RelatedClass("CheckProject_Resp","CheckProjectResp")]
			public CheckProjectResponse Response { get; set; }
			public Guid Key { get; set; }
		}
		
		/// <summary>
		/// The Guid fields and Role are nullable, so values the reply omits stay null instead of
		/// becoming Guid.Empty or the enum's zero member.
		/// </summary>
		public class CheckProjectResponse		{
			
			
			public bool Exists { get; set; }
			
			
			public bool IsEnabled { get; set; }
			
			
			public bool HaveAccess { get; set; }
			
			
			public string ManagerFullName { get; set; }
			
			
			public string ManagerEmail { get; set; }
			
			
			public string ProjectName { get; set; }
			
			
			public string ProjectCode { get; set; }
			
			
			public Guid? ProjectId { get; set; }
			
			
			public Guid? ParticipantId { get; set; }
			
			
			public bool CanIssue { get; set; }
			
			
			public bool CanReceive { get; set; }
			
			
			public BRIRIBEX.Model.Enum.ProjectParticipantRole? Role { get; set; }
			
			
			public string PWDMProjectHomepageUrl { get; set; }
			
			
			public string PPDProjectHomepageUrl { get; set; }
		}
		
		/// <summary>
		/// Checks the matrix named by DxMatrixId; IsNotificationRequired travels as a plain flag
		/// next to it.
		/// </summary>
		private class CheckDxMRequest : IOperationRequest		{
			public Guid DxMatrixId { get; set; }
			public bool IsNotificationRequired { get; set; }
			[RelatedClass("CheckProjectDxM_Resp","CheckProjectDxMResp")]
			public CheckDxMResponse Response { get; set; }
		}
		
		public class CheckDxMResponse		{
			/// <summary>
			/// All seven problem collections start empty, so a successful check can leave them
			/// untouched and callers can read Count without guarding against null.
			/// </summary>
			public CheckDxMResponse()
			{
				NotExistingParticipants = new List<StringBox>();
				NotExistingAttributes = new List<StringBox>();
				NotExistingPurposes = new List<StringBox>();
				InvalidResponseTypes = new List<InvalidResponseType>();
				InvalidResponseTypesV2 = new List<StringBox>();
				MismatchedProjects = new List<StringBox>();
				DuplicateParticipants = new List<StringBox>();
			}
			
			public bool Success { get; set; }
			public ICollection<StringBox> NotExistingParticipants { get; set; }
			public ICollection<StringBox> NotExistingAttributes { get; set; }
			public ICollection<StringBox> NotExistingPurposes { get; set; }
			/// <summary>
			/// Reports each invalid response type as a structured record of purpose, row and type.
			/// </summary>
			public ICollection<InvalidResponseType> InvalidResponseTypes { get; set; }
			/// <summary>
			/// Holds the same kind of problem as plain strings rather than structured records.
			/// </summary>
			public ICollection<StringBox> InvalidResponseTypesV2 { get; set; }
			public ICollection<StringBox> MismatchedProjects { get; set; }
			
			public ICollection<StringBox> DuplicateParticipants { get; set; }
			
			
			/// <summary>
			/// Inside CheckDxMResponse, the name StringBox resolves to this nested type, not to
			/// Operations.StringBox further down, even though both wrap a single Value string.
			/// </summary>
			public class StringBox
			{
				public string Value { get; set; }
			}	
		}
		
		public class InvalidResponseType
		{
			public string PurposeName { get; set; }
			public string RowName { get; set; }
			public string ResponseType { get; set; }
		}
		
		/// <summary>
		/// Like CheckProjectRequest, it sends one Key and receives a reply with a single Exists
		/// flag.
		/// </summary>
		private class CheckRepositoryRequest : IOperationRequest		{
			[RelatedClass("CheckRepository_Resp","CheckRepositoryResp")]
			public CheckRepositoryResponse Response { get; set; }
			public Guid Key { get; set; }
		}
		
		private class CheckRepositoryResponse		{
			public bool Exists { get; set; }
		}
		
		/// <summary>
		/// The package to compress goes through the RelatedClass-marked Package property; TaskId is
		/// nullable, so a request without a task leaves it null.
		/// </summary>
		private class CompressOperation : IOperationRequest		{
			[RelatedClass("Compress_OP","OP")]
			public OutgoingPackage Package { get; set; }
			
			
			public CompressType CompressType { get; set; }
			
			
			public Guid? TaskId { get; set; }
		}
		
		/// <summary>
		/// Carries the result of compressing Package: Success, the resulting blob URI and an error
		/// log id, with an optional TaskId.
		/// </summary>
		private class CompressSubmitOperation : IOperationRequest		{
			[RelatedClass("CompressSubmit_OP","OP")]
			public OutgoingPackage Package { get; set; }
			public CompressType CompressType { get; set; }
			public bool Success { get; set; }
			public string ResultBlobUri { get; set; }
			
			
			public Guid? TaskId { get; set; }
			
			
			public string LogErrorId { get; set; }
		}
		
		/// <summary>
		/// The reply forms a tree: one CopyDate, then one entry for each forwarded package, each
		/// listing the response changes made to it, and each change listing its attached files.
		/// </summary>
		public class CopyForwardedResponsesResponse		{
			public sealed class ForwardedPackageChange			{
				public Guid ForwardedPackageId { get; set; }
				/// <summary>
				/// Collections are initialized inline, so a change entry with no responses has an
				/// empty list rather than null.
				/// </summary>
				public ICollection<ResponseChange> ResponsesChanges { get; set; } = new List<ResponseChange>();
			}
			
			/// <summary>
			/// Links an incoming response to the outgoing response built from it, together with its
			/// comment and attachments.
			/// </summary>
			public sealed class ResponseChange			{
				public Guid IncomingResponseId { get; set; }
				public Guid OutgoingResponseId { get; set; }
				public string Comment { get; set; }
				public ICollection<IncomingPackageItemResponseFile> Attachments { get; set; } = new List<IncomingPackageItemResponseFile>();
			}
			
			public sealed class IncomingPackageItemResponseFile			{
				/// <summary>
				/// Within CopyForwardedResponsesResponse, File refers to the nested sealed class
				/// below, not to any library type.
				/// </summary>
				public File File { get; set; }
			}
			
			public sealed class File			{
				
				public Guid Id { get; set; }
				
				public string Name { get; set; }
				
				/// <summary>
				/// Nullable, so a file with no known type keeps null rather than the enum's zero
				/// member.
				/// </summary>
				public FileType? Type { get; set; }
				
				public string Url { get; set; }
				
				public string ThumbnailUrl { get; set; }
				
				/// <summary>
				/// Declared as long, so sizes above int.MaxValue bytes fit.
				/// </summary>
				public long Size { get; set; }
			}
			
			public DateTime CopyDate { get; set; }
			public ICollection<ForwardedPackageChange> ForwardedPackageChanges { get; set; } = new List<ForwardedPackageChange>();
		}
		
		/// <summary>
		/// The parameterless constructor leaves ForwardedPackagesIds null; the three-argument
		/// constructor stores the given collection reference directly, without copying it.
		/// </summary>
		private class CopyForwardedResponsesRequest : IOperationRequest		{
			/// <summary>
			/// Sent as a flag alongside the package ids.
			/// </summary>
			public bool SaveChanges { get; set; }
			public Guid IncomingPackageId { get; set; }
			public ICollection<Guid> ForwardedPackagesIds { get; set; }
			public CopyForwardedResponsesRequest()
			{
				
			}
			public CopyForwardedResponsesRequest(Guid incomingPackageId, ICollection<Guid> forwardedPackagesIds, bool saveChanges)
			{
				IncomingPackageId = incomingPackageId;
				ForwardedPackagesIds = forwardedPackagesIds;
				SaveChanges = saveChanges;
			}
			
			
			[RelatedClass("CopyForwardedResponses_Resp","CopyForwardedResponsesResp")]
			public CopyForwardedResponsesResponse Response { get; set; }
		}
		
		/// <summary>
		/// Names a source project and a destination project; no reply property is declared.
		/// </summary>
		private class CopyProjectCoverLetterTemplatesOperation : IOperationRequest		{
			public Guid SourceProjectId { get; set; }
			public Guid DestProjectId { get; set; }
		}
		
		/// <summary>
		/// Each settings area gets its own copy choice. Numbering and ProjectWiseStorage use
		/// CopyAction, while every other area uses CopyActionMergeable.
		/// </summary>
		private class CopyProjectSettingsRequest : IOperationRequest		{
			public string SourceProjectUri { get; set; }
			public CopyActionMergeable AnswerReviewRequiredField { get; set; }
			public CopyActionMergeable AttributeTemplateSets { get; set; }
			public CopyActionMergeable Classifications { get; set; }
			public CopyActionMergeable CoverLetterTemplates { get; set; }
			public CopyActionMergeable Notifications { get; set; }
			
			public CopyAction Numbering { get; set; }
			
			public CopyAction ProjectWiseStorage { get; set; }
			
			public CopyActionMergeable PurposeTemplates { get; set; }
			public CopyActionMergeable SchedulingSettings { get; set; }
			public CopyActionMergeable PackageSubtypes { get; set; }
			public CopyActionMergeable EnhancedVisibility { get; set; }
			[RelatedClass("CopyProjectSettings_Resp","CopyProjectSettingsResp")]
			public CopyProjectSetttingsResponse Response { get; set; }
		}
		
		public class CopyProjectSetttingsResponse		{
			
			public ProjectSettingsCopied SettingsCopied { get; set; }
		}
		
		/// <summary>
		/// EcClassName is also the start of the first RelatedClass argument on Response
		/// ("CreateProjParticipants_Resp"). Requests sends a batch of participants in one call.
		/// </summary>
		internal class CreateProjectParticipantsRequest : IOperationRequest		{
			internal const string EcClassName = "CreateProjParticipants";
			
			public CreateProjectParticipantsRequest()
			{
				
				// The batch starts empty; callers add one DTO per participant to create.
				Requests = new List<DTO>();
			}
			public bool SendNotifications { get; set; }
			
			public class DTO			{
				
				/// <summary>
				/// A plain int, unlike the Guid Id that the created participant gets in the reply.
				/// </summary>
				public int Id { get; set; }
				public string Email { get; set; }
				public bool CanIssue { get; set; }
				public bool CanReview { get; set; }
				public bool CanReviewAnswer { get; set; }
				public bool CanReceive { get; set; }
				public ProjectParticipantRole Role { get; set; }
				
				public string RoleTitle { get; set; }
			}
			
			public ICollection<DTO> Requests { get; set; }
			[RelatedClass("CreateProjParticipants_Resp","CreateProjParticipantsResp")]
			public CreateProjectParticipantsResponse Response { get; set; }
		}
		
		internal class CreateProjectParticipantsResponse		{
			/// <summary>
			/// Equals the second RelatedClass argument on
			/// CreateProjectParticipantsRequest.Response.
			/// </summary>
			internal const string EcClassName = "CreateProjParticipantsResp";
			
			public CreateProjectParticipantsResponse()
			{
				Responses = new List<DTO>();
			}
			
			/// <summary>
			/// Each result embeds a request DTO together with either the created participant's
			/// permissions and Guid Id or an Error string.
			/// </summary>
			public class DTO			{
				public CreateProjectParticipantsRequest.DTO Request { get; set; }
				
				public class ProjectParticipantClass				{
					
					public Guid Id { get; set; }
					public bool CanIssue { get; set; }
					public bool CanReview { get; set; }
					public bool CanReviewAnswer { get; set; }
					public bool CanReceive { get; set; }
					public ProjectParticipantRole Role { get; set; }
					
					public string RoleTitle { get; set; }
				}
				
				public ProjectParticipantClass ProjectParticipant { get; set; }
				public string Error { get; set; }
			}
			public ICollection<DTO> Responses { get; set; }
		}
		
		/// <summary>
		/// Has the same fields as CreateProjectParticipantsRequest.DTO except the int Id.
		/// </summary>
		public class ProjectParticipantToCreate
		{
			public string Email { get; set; }
			public bool CanIssue { get; set; }
			public bool CanReview { get; set; }
			public bool CanReviewAnswer { get; set; }
			public bool CanReceive { get; set; }
			public ProjectParticipantRole Role { get; set; }
			public string RoleTitle { get; set; }
		}
		
		/// <summary>
		/// Pairs a participant with an Error; because it is a struct,
		/// default(CreateProjectParticipantsOut) has both properties null.
		/// </summary>
		public struct CreateProjectParticipantsOut
		{
			public ProjectParticipant ProjectParticipant { get; set; }
			public Error Error { get; set; }
		}
		
		/// <summary>
		/// Both related entities are sent through RelatedClass-marked properties; EcClassName
		/// matches the start of both RelatedClass first arguments.
		/// </summary>
		private sealed class DelegateIncomingPackageRecipientRequest : IOperationRequest		{
			public const string EcClassName = "DelegateIncomingPackageRecipient";
			[RelatedClass("DelegateIncomingPackageRecipient_IPRecip","IPRecip")]
			public IncomingPackageRecipient IncomingPackageRecipient { get; set; }
			[RelatedClass("DelegateIncomingPackageRecipient_ProjParticipant","ProjParticipant")]
			public ProjectParticipant ProjectParticipant { get; set; }
		}
		
		public sealed class DelegateIncomingPackageRecipientOperationClass : IDelegateIncomingPackageRecipientOperationClass
		{
			/// <summary>
			/// Every Execute and ExecuteAsync call goes through this client; the constructor stores
			/// it without checking for null.
			/// </summary>
			private readonly Client m_client; 
			public DelegateIncomingPackageRecipientOperationClass(Client client)
			{
				m_client = client;
			}
	
			
			/// <summary>
			/// Wraps the two Guids in new entities that have only Id set, then uses the same
			/// private path as the entity overload.
			/// </summary>
			public void Execute(string repositoryId, Guid incomingPackageRecipientId, Guid projectParticipantId, string authenticationToken = null)
			{
				Execute(repositoryId, new DelegateIncomingPackageRecipientRequest { IncomingPackageRecipient = new IncomingPackageRecipient{Id = incomingPackageRecipientId}, ProjectParticipant = new ProjectParticipant{Id = projectParticipantId} }, authenticationToken);	
			}
			
			
			/// <summary>
			/// The entities are passed by reference into the request; only their Ids are read later
			/// by the projection.
			/// </summary>
			public void Execute(string repositoryId, IncomingPackageRecipient incomingPackageRecipient, ProjectParticipant projectParticipant, string authenticationToken = null)
			{
				Execute(repositoryId, new DelegateIncomingPackageRecipientRequest { IncomingPackageRecipient = incomingPackageRecipient, ProjectParticipant = projectParticipant }, authenticationToken);	
			}
			
			
			/// <summary>
			/// Async counterpart of the Guid overload; cancellationToken is passed through to the
			/// client call.
			/// </summary>
			public async System.Threading.Tasks.Task ExecuteAsync(string repositoryId, Guid incomingPackageRecipientId, Guid projectParticipantId, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken))
			{
				await ExecuteAsync(repositoryId, new DelegateIncomingPackageRecipientRequest { IncomingPackageRecipient = new IncomingPackageRecipient{Id = incomingPackageRecipientId}, ProjectParticipant = new ProjectParticipant{Id = projectParticipantId} }, authenticationToken, cancellationToken).ConfigureAwait(false);	
			}
			
			
			public async System.Threading.Tasks.Task ExecuteAsync(string repositoryId, IncomingPackageRecipient incomingPackageRecipient, ProjectParticipant projectParticipant, string authenticationToken = null, System.Threading.CancellationToken cancellationToken = default(System.Threading.CancellationToken))
			{
				await ExecuteAsync(repositoryId, new DelegateIncomingPackageRecipientRequest { IncomingPackageRecipient = incomingPackageRecipient, ProjectParticipant = projectParticipant }, authenticationToken, cancellationToken).ConfigureAwait(false);	
			}
			
			/// <summary>
			/// The projection reads x.IncomingPackageRecipient.Id and x.ProjectParticipant.Id, so
			/// both entities must be non-null when it runs; the Guid overloads always meet this.
			/// The synchronous path calls Create, while the async path calls
			/// AsyncOperationExecuteAsync.
			/// </summary>
			void Execute(string repositoryId, DelegateIncomingPackageRecipientRequest request, string authenticationToken)
			{
				m_client.Create(request, x => new 
				{
					IncomingPackageRecipient = new { Id = x.IncomingPackageRecipient.Id }, 
					ProjectParticipant = new { Id = x.ProjectParticipant.Id }
				 }, repositoryId, authenticationToken: authenticationToken);	
			}
			
			/// <summary>
			/// ConfigureAwait(false) lets the continuation run on any thread instead of the
			/// captured synchronization context.
			/// </summary>
			async System.Threading.Tasks.Task ExecuteAsync(string repositoryId, DelegateIncomingPackageRecipientRequest request, string authenticationToken, System.Threading.CancellationToken cancellationToken)
			{
				await 
				m_client.AsyncOperationExecuteAsync(repositoryId, request, x => new 
				{
					IncomingPackageRecipient = new { Id = x.IncomingPackageRecipient.Id }, 
					ProjectParticipant = new { Id = x.ProjectParticipant.Id }
				 }, authenticationToken: authenticationToken, cancellationToken: cancellationToken).ConfigureAwait(false);	
			}
		}
		
		/// <summary>
		/// Like DisableProjectOperation, it targets a Project through a RelatedClass-marked
		/// property and declares no reply.
		/// </summary>
		private class DeleteProjectDxmOperation : IOperationRequest		{
			[RelatedClass("DeleteProjectDxM_Proj","Proj")]
			public Project Project { get; set; }
		}
		
		private class DisableProjectOperation : IOperationRequest		{
			[RelatedClass("DisableProject_Proj","Proj")]
			public Project Project { get; set; }
		}
		
		/// <summary>
		/// The count and both timestamps are nullable, so a role that reports none of them leaves
		/// them null.
		/// </summary>
		public class RoleInfo		{
			public bool IsAlive { get; set; }
			public int? QueueElementCount { get; set; }
			public string RoleId { get; set; }
			public string RoleType { get; set; }
			public DateTime? Timestamp { get; set; }
			public string DeploymentId { get; set; }
			public DateTime? LastProcessTime { get; set; }
			public string LastProcessEntryPoint { get; set; }
			public bool IsStaging { get; set; }
		}
		
		/// <summary>
		/// Takes the same inputs as DummyTestRequest; the two differ only in reply type, which here
		/// is role names wrapped in StringBox.
		/// </summary>
		public class DummyPingRequest : IOperationRequest		{
			public Guid Key { get; set; }
			public bool CancelActivePing { get; set; }
			[RelatedClass("DummyPing_Resp","DummyPingResp")]
			public DummyPingResponse Response { get; set; }
		}
		
		/// <summary>
		/// Its reply lists a RoleInfo for each role instead of a plain name.
		/// </summary>
		public class DummyTestRequest : IOperationRequest		{
			public Guid Key { get; set; }
			public bool CancelActivePing { get; set; }
			[RelatedClass("DummyTest_Resp","DummyTestResp")]
			public DummyTestResponse Response { get; set; }
		}
		
		/// <summary>
		/// This is the StringBox that DummyPingResponse uses; CheckDxMResponse declares its own
		/// nested type with the same shape.
		/// </summary>
		public class StringBox
		{
			public string Value { get; set; }
		}		
		
		public class DummyPingResponse		{
			public DummyPingResponse()
			{
				Roles = new List<StringBox>();
			}
			
			public ICollection<StringBox> Roles { get; set; }
		}
		
		public class DummyTestResponse		{
			public DummyTestResponse()
			{
				Roles = new List<RoleInfo>();
			}
			
			public ICollection<RoleInfo> Roles { get; set; }
		}
		
		public class EnableInstantInviteNotificationsResponse		{
			
			public bool Enabled { get; set; }
		}
		
		/// <summary>
		/// Sends an email and the desired on/off state; the reply's Enabled flag carries the
		/// resulting state.
		/// </summary>
		private class EnableInstantInviteNotificationsRequest : IOperationRequest		{
			
			public string Email { get; set; }
			
			public bool Enable { get; set; }
			[RelatedClass("EnableInstantInviteNotifications_Resp","EnableInstantInviteNotificationsResp")]
			public EnableInstantInviteNotificationsResponse Response { get; set; }
		}
		
		/// <summary>
		/// Declares no members, so the request carries nothing beyond its type.
		/// </summary>
		private class EnableProjectOperation : IOperationRequest		{
		}
		
		/// <summary>
		/// Identifies the object by three strings, all of them optional at the type level.
		/// </summary>
		private class FindReferencedPackagesRequest : IOperationRequest		{
			
			
			
			
			public string RepositoryName { get; set; }
			public string ObjectId { get; set; }
			
			
			public string ObjectType { get; set; }
			[RelatedClass("FindReferencedPackages_Resp","FindReferencedPackagesResp")]
			public FindReferencedPackagesResponse Response { get; set; }
		}
		
		/// <summary>
		/// No constructor initializes these three collections, so each stays null unless a value is
		/// assigned.
		/// </summary>
		public class FindReferencedPackagesResponse		{
			
			public ICollection<ReferencedPackage> IncomingPackages { get; set; }
			
			public ICollection<ReferencedPackage> OutgoingPackages { get; set; }
			
			public ICollection<ReferencedPackage> Drafts { get; set; }
		}

		public partial class ReferencedPackages
		{
			/// <summary>
			/// Uses list-item element types, unlike FindReferencedPackagesResponse, which uses
			/// ReferencedPackage.
			/// </summary>
			public ICollection<IncomingPackageListItem> IncomingPackages { get; set; }
			public ICollection<OutgoingPackageListItem> OutgoingPackages { get; set; }
		}
	}
}
