/*
 * Builds request objects for a remote service and sends each one through the shared WSGSharp
 * client held in m_client. Most methods turn plain ids into stub entities that carry only an Id,
 * then call the client's generic Create with the request, a projection of the request members, and
 * sometimes a second projection over the result. They pass the repository id where one is needed
 * and the optional token, and return the result's Response or one value from it. Two properties
 * build operation objects on first use and cache them in private fields; all of them get the same
 * client. No method depends on another having been called first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BTSTypes;

namespace BTSTypes
{
    public partial class Operations : IOperations
    {
        /// <summary>
        /// Built on first read and cached in its field by the ??= pattern, so later reads return
        /// the same instance.
        /// </summary>
        public IAcknowledgeIncomingPackageOperationClass AcknowledgeIncomingPackageOperation => m_acknowledgeIncomingPackageOperation ?? (m_acknowledgeIncomingPackageOperation = new AcknowledgeIncomingPackageOperationClass(m_client));

        public void AcknowledgeIncomingPackage(
			string repositoryId,
			Guid packageId,
			string authenticationToken = null)
        {
			// No result projection is given here, so the call returns nothing; the package id goes
			// in twice, once as the request projection and once as the result selector.
			m_client.Create<AcknowledgeIncomingPackageRequest>(
				new AcknowledgeIncomingPackageRequest{
					IncomingPackage = new IncomingPackage
					{
						Id = packageId
					}
				},
				x => x.IncomingPackage.Id,
				x => x.IncomingPackage.Id,
				repositoryId,
				authenticationToken);
        }

        /// <summary>
        /// The parameter is spelled incomingPageItemResponseIds, but each id becomes an
        /// IncomingPackageItemResponse stub.
        /// </summary>
        public AddAdditionalReviewersResponse AddAdditionalReviewers(
			string repositoryId,
			IEnumerable<Guid> incomingPageItemResponseIds,
			DateTime responseDueDate,
			int responseDueReminderDaysCount,
			string message,
			IEnumerable<Guid> participantIds,
			string authenticationToken = null)
        {
			// Both id sequences are read once and copied into Lists by ToList, so a lazy sequence
			// runs only here. An empty sequence gives an empty list. Only the Response member of
			// the result is returned.
			return m_client.Create<AddAdditionalReviewersRequest>(
				new AddAdditionalReviewersRequest{
					ItemResponses = incomingPageItemResponseIds
						.Select(x => new IncomingPackageItemResponse
						{
							Id = x
						})
						.ToList(),
					ResponseDueDate = responseDueDate,
					ResponseDueReminderDaysCount = responseDueReminderDaysCount,
					Participants = participantIds
						.Select(x => new ProjectParticipant
						{
							Id = x
						})
						.ToList(),
					Message = message
				},
				x => new
				{
					ItemResponses = x.ItemResponses,
					ResponseDueDate = x.ResponseDueDate,
					ResponseDueReminderDaysCount = x.ResponseDueReminderDaysCount,
					Participants = x.Participants,
					Message = x.Message
				},
				x => new { Response = new { x = x, Response = x.Response } },
				repositoryId,
				authenticationToken).Response;
        }

        /// <summary>
        /// Unlike AddAdditionalReviewers, the reviewers collection goes into the request as the
        /// same reference, not as stubs built from ids.
        /// </summary>
        public AddAdditionalReviewersV2Response AddAdditionalReviewersV2(
			string repositoryId,
			IEnumerable<Guid> incomingPageItemResponseIds,
			DateTime responseDueDate,
			int responseDueReminderDaysCount,
			string message,
			ICollection<ResponseReviewer> reviewers,
			string authenticationToken = null)
        {
			// Same flow as AddAdditionalReviewers; only the Reviewers member differs from the
			// Participants list built there.
			return m_client.Create<AddAdditionalReviewersV2Request>(
				new AddAdditionalReviewersV2Request{
					ItemResponses = incomingPageItemResponseIds
						.Select(x => new IncomingPackageItemResponse
						{
							Id = x
						})
						.ToList(),
					ResponseDueDate = responseDueDate,
					ResponseDueReminderDaysCount = responseDueReminderDaysCount,
					Reviewers = reviewers,
					Message = message
				},
				x => new
				{
					ItemResponses = x.ItemResponses,
					ResponseDueDate = x.ResponseDueDate,
					ResponseDueReminderDaysCount = x.ResponseDueReminderDaysCount,
					Reviewers = x.Reviewers,
					Message = x.Message
				},
				x => new { Response = new { x = x, Response = x.Response } },
				repositoryId,
				authenticationToken).Response;
        }

        /// <summary>
        /// The responseDueDate and responseDueReminderDaysCount parameters fill the request's
        /// AnswerDueDate and AnswerDueReminderDaysCount members.
        /// </summary>
        public void AddAnswerAdvisors(
			string repositoryId,
			Guid incomingRfiQuestionRecipientAnswerId,
			DateTime responseDueDate,
			int responseDueReminderDaysCount,
			string message,
			IEnumerable<Guid> participantIds,
			string authenticationToken = null)
        {
			// Only a request projection is passed, with no result selector, so the method returns
			// nothing.
			m_client.Create<AddAnswerAdvisorsRequest>(
				new AddAnswerAdvisorsRequest{
					RecipientAnswer = new IncomingRfiQuestionRecipientAnswer
					{
						Id = incomingRfiQuestionRecipientAnswerId
					},
					AnswerDueDate = responseDueDate,
					AnswerDueReminderDaysCount = responseDueReminderDaysCount,
					Participants = participantIds
						.Select(x => new ProjectParticipant
						{
							Id = x
						})
						.ToList(),
					Message = message
				},
				x => new
				{
					RecipientAnswer = x.RecipientAnswer,
					AnswerDueDate = x.AnswerDueDate,
					AnswerDueReminderDaysCount = x.AnswerDueReminderDaysCount,
					Participants = x.Participants,
					Message = x.Message
				},
				repositoryId,
				authenticationToken);
        }

        /// <summary>
        /// Unlike AddAnswerAdvisors, the answer id goes in as a plain RecipientAnswerId rather than
        /// a stub object, and the advisors collection is passed as given.
        /// </summary>
        public void AddAnswerAdvisorsV2(
			string repositoryId,
			Guid incomingRfiQuestionRecipientAnswerId,
			DateTime responseDueDate,
			int responseDueReminderDaysCount,
			string message,
			ICollection<RfiAdvisor> advisors,
			string authenticationToken = null)
        {
			m_client.Create<AddAnswerAdvisorsV2Request>(
				new AddAnswerAdvisorsV2Request{
					RecipientAnswerId = incomingRfiQuestionRecipientAnswerId,
					AnswerDueDate = responseDueDate,
					AnswerDueReminderDaysCount = responseDueReminderDaysCount,
					Advisors = advisors,
					Message = message
				},
				x => new
				{
					RecipientAnswerId = x.RecipientAnswerId,
					AnswerDueDate = x.AnswerDueDate,
					AnswerDueReminderDaysCount = x.AnswerDueReminderDaysCount,
					Advisors = x.Advisors,
					Message = x.Message
				},
				repositoryId,
				authenticationToken);
        }

        /// <summary>
        /// The optional folderId decides whether a Folder member is built and sent. Otherwise the
        /// two paths are the same.
        /// </summary>
        public void AddExtractedFilesToPackage(
			string repositoryId,
			Guid packageId,
			Guid compressedFileId,
			Guid? folderId = null,
			string authenticationToken = null)
        {
			// Package and compressed file are stubs that carry only their ids.
			var request = new AddExtractedFilesToPackageRequest{
				Package = new OutgoingPackage
				{
					Id = packageId
				},
				CompressedFile = new File
				{
					Id = compressedFileId
				}
			};

			// Folder is set only when an id is given. The matching projection then includes it, so
			// a call with no folder sends just Package and CompressedFile.
			if (folderId.HasValue)
			{
				// Assigned after construction because it only exists on this branch.
				request.Folder = new OutgoingPackageFolder
				{
					Id = folderId.Value
				};

				// The three-member projection is used only when Folder was set just above.
				m_client.Create<AddExtractedFilesToPackageRequest>(
					request,
					x => new
					{
						Package = x.Package,
						CompressedFile = x.CompressedFile,
						Folder = x.Folder
					},
					x => x.Package.Id,
					repositoryId,
					authenticationToken);
			}
			else
			{
				// Folder stays unset here and is left out of the projection, so nothing is sent
				// for it.
				m_client.Create<AddExtractedFilesToPackageRequest>(
					request,
					x => new
					{
						Package = x.Package,
						CompressedFile = x.CompressedFile
					},
					x => x.Package.Id,
					repositoryId,
					authenticationToken);
			}
        }

        /// <summary>
        /// The unArchive flag is passed through as it is, and both package groups go in one
        /// request.
        /// </summary>
        public ArchiveResponse Archive(
			string repositoryId,
			IEnumerable<Guid> incomingPackageIds,
			IEnumerable<Guid> outgoingPackageIds,
			bool unArchive,
			string authenticationToken = null)
        {
			// Each id sequence becomes a List of stubs that carry only an Id. Passing null for
			// either sequence makes Select throw before the client is called.
			var request = new ArchiveRequest{
				OutgoingPackages = outgoingPackageIds
					.Select(x => new OutgoingPackage
					{
						Id = x
					})
					.ToList(),
				IncomingPackages = incomingPackageIds
					.Select(x => new IncomingPackage
					{
						Id = x
					})
					.ToList(),
				UnArchive = unArchive
			};

			// The result projection picks the incoming and outgoing package groups from the
			// response. Only Response is returned.
			return m_client.Create<ArchiveRequest>(
				request,
				x => new { OutgoingPackages = x.OutgoingPackages, IncomingPackages = x.IncomingPackages, UnArchive = x.UnArchive },
				x => new { IncomingPackages = x.Response.IncomingPackages, OutgoingPackages = x.Response.OutgoingPackages },
				repositoryId,
				authenticationToken).Response;
        }

        /// <summary>
        /// Created lazily and cached like AcknowledgeIncomingPackageOperation, with the same
        /// client.
        /// </summary>
        public ICancelAnswerReviewRequestOperationClass CancelAnswerReviewRequestOperation => m_cancelAnswerReviewRequestOperationClass ?? (m_cancelAnswerReviewRequestOperationClass = new CancelAnswerReviewRequestOperationClass(m_client));

        /// <summary>
        /// The ids go in as plain Guid members, not as stub entities.
        /// </summary>
        public void CancelExtract(
			string repositoryId,
			Guid packageId,
			Guid compressedFileId,
			string authenticationToken = null)
        {
			var request = new CancelExtractRequest{
				PackageId = packageId,
				FileId = compressedFileId
			};

			m_client.Create<CancelExtractRequest>(
				request,
				x => new
				{
					PackageId = x.PackageId,
					FileId = x.FileId
				},
				repositoryId,
				authenticationToken);
        }

        /// <summary>
        /// This overload asks about one compressed file and expects exactly one status back.
        /// </summary>
        public CheckAddedExtractedFilesToPackageResponse.Info CheckAddedExtractedFilesToPackage(
			string repositoryId,
			Guid packageId,
			Guid compressedFileId,
			string authenticationToken = null)
        {
			var request = new CheckAddedExtractedFilesToPackageRequest{
				Package = new OutgoingPackage {
					Id = packageId
				},
				CompressedFile = new File
				{
					Id = compressedFileId
				}
			};

			// Statuses is read straight from the response, so the next step depends on that
			// collection.
			var infos = m_client.Create<CheckAddedExtractedFilesToPackageRequest>(
				request,
				x => new
				{
					Package = x.Package,
					CompressedFile = x.CompressedFile
				},
				x => x.Response,
				repositoryId,
				authenticationToken).Response.Statuses;

			// Single throws if Statuses is empty or has more than one entry, so callers get an
			// exception rather than a default.
			return infos.Single();
        }

        /// <summary>
        /// Instead of a file id, this overload filters by personUri and an optional afterDate. It
        /// returns the whole response rather than one status.
        /// </summary>
        public CheckAddedExtractedFilesToPackageResponse CheckAddedExtractedFilesToPackage(
            string repositoryId,
            Guid packageId,
            string personUri,
            DateTime? afterDate = null,
            string authenticationToken = null)
        {
            var request = new CheckAddedExtractedFilesToPackageRequest
            {
                Package = new OutgoingPackage { Id = packageId },
                PersonUri = personUri,
                AfterDate = afterDate
            };

            // The result projection selects the response and wraps each status. Only Response is
            // handed back.
            var response = m_client.Create<CheckAddedExtractedFilesToPackageRequest>(
                request,
                x => new { Package = x.Package, PersonUri = x.PersonUri, AfterDate = x.AfterDate },
                x => new { Response = x.Response, Statuses = x.Response.Statuses.Select(status => new { status = status }) },
                repositoryId,
                authenticationToken).Response;

            return response;
        }

        /// <summary>
        /// Each CheckOrgDb and CheckOrgDbLegacy overload sends a CheckOrgDbRequest with the same
        /// result projection (Exists and AccessibleDbLocations). They differ in which key they
        /// send, whether a DataLocationGuid is sent, and whether the locations come back through an
        /// out parameter.
        /// </summary>
        public bool CheckOrgDb(
			Guid ultimateReferenceId,
			Guid dataLocationGuid,
			string authenticationToken = null)
        {
			// No repository id is passed; the token is given by name so the positional repository
			// argument is skipped.
			return m_client.Create<CheckOrgDbRequest>(
				new CheckOrgDbRequest{
					UltimateReferenceId = ultimateReferenceId,
					DataLocationGuid = dataLocationGuid,
				},
				x => new { UltimateReferenceId = x.UltimateReferenceId, DataLocationGuid = x.DataLocationGuid },
				x => new { Exists = x.Response.Exists, AccessibleDbLocations = x.Response.AccessibleDbLocations },
				authenticationToken: authenticationToken).Response.Exists;
        }

        /// <summary>
        /// Same request as the overload above, but it also returns the accessible locations.
        /// </summary>
        public bool CheckOrgDb(
			Guid ultimateReferenceId,
			Guid dataLocationGuid,
			out ICollection<Guid> accessibleDbLocations,
			string authenticationToken = null)
        {
			var res = m_client.Create<CheckOrgDbRequest>(
				new CheckOrgDbRequest{
					UltimateReferenceId = ultimateReferenceId,
					DataLocationGuid = dataLocationGuid,
				},
				x => new { UltimateReferenceId = x.UltimateReferenceId, DataLocationGuid = x.DataLocationGuid },
				x => new { Exists = x.Response.Exists, AccessibleDbLocations = x.Response.AccessibleDbLocations },
				authenticationToken: authenticationToken).Response;

			// Only the Id of each returned location is kept, copied into a new array. For example,
			// two returned locations give a two-element Guid array.
			accessibleDbLocations = res.AccessibleDbLocations.Select(x => x.Id).ToArray();
			return res.Exists;
        }

        /// <summary>
        /// Sends only UltimateReferenceId; DataLocationGuid is neither set nor included in the
        /// projection.
        /// </summary>
        public bool CheckOrgDb(
			Guid ultimateReferenceId,
			string authenticationToken = null)
        {
			return m_client.Create<CheckOrgDbRequest>(
				new CheckOrgDbRequest{
					UltimateReferenceId = ultimateReferenceId
				},
				x => new { UltimateReferenceId = x.UltimateReferenceId },
				x => new { Exists = x.Response.Exists, AccessibleDbLocations = x.Response.AccessibleDbLocations },
				authenticationToken: authenticationToken).Response.Exists;
        }

        /// <summary>
        /// Reference-id-only variant that also reports the accessible location ids.
        /// </summary>
        public bool CheckOrgDb(
			Guid ultimateReferenceId,
			out ICollection<Guid> accessibleDbLocations,
			string authenticationToken = null)
        {
			var res = m_client.Create<CheckOrgDbRequest>(
				new CheckOrgDbRequest{
					UltimateReferenceId = ultimateReferenceId
				},
				x => new { UltimateReferenceId = x.UltimateReferenceId },
				x => new { Exists = x.Response.Exists, AccessibleDbLocations = x.Response.AccessibleDbLocations },
				authenticationToken: authenticationToken).Response;

			// Same Id-only copy as the other out overloads.
			accessibleDbLocations = res.AccessibleDbLocations.Select(x => x.Id).ToArray();
			return res.Exists;
        }

        /// <summary>
        /// The legacy variants key the lookup by the string UltimateSiteId instead of the Guid
        /// UltimateReferenceId. The rest of the flow is the same.
        /// </summary>
        public bool CheckOrgDbLegacy(
			string ultimateSiteId,
			Guid dataLocationGuid,
			string authenticationToken = null)
        {
			return m_client.Create<CheckOrgDbRequest>(
				new CheckOrgDbRequest{
					UltimateSiteId = ultimateSiteId,
					DataLocationGuid = dataLocationGuid,
				},
				x => new { UltimateSiteId = x.UltimateSiteId, DataLocationGuid = x.DataLocationGuid },
				x => new { Exists = x.Response.Exists, AccessibleDbLocations = x.Response.AccessibleDbLocations },
				authenticationToken: authenticationToken).Response.Exists;
        }

        /// <summary>
        /// Site-id variant with a data location that also returns location ids.
        /// </summary>
        public bool CheckOrgDbLegacy(
			string ultimateSiteId,
			Guid dataLocationGuid,
			out ICollection<Guid> accessibleDbLocations,
			string authenticationToken = null)
        {
			var res = m_client.Create<CheckOrgDbRequest>(
				new CheckOrgDbRequest{
					UltimateSiteId = ultimateSiteId,
					DataLocationGuid = dataLocationGuid,
				},
				x => new { UltimateSiteId = x.UltimateSiteId, DataLocationGuid = x.DataLocationGuid },
				x => new { Exists = x.Response.Exists, AccessibleDbLocations = x.Response.AccessibleDbLocations },
				authenticationToken: authenticationToken).Response;

			// Only location ids are copied out, as in the reference-id overloads.
			accessibleDbLocations = res.AccessibleDbLocations.Select(x => x.Id).ToArray();
			return res.Exists;
        }

        /// <summary>
        /// Sends only UltimateSiteId, with no data location.
        /// </summary>
        public bool CheckOrgDbLegacy(
			string ultimateSiteId,
			string authenticationToken = null)
        {
			return m_client.Create<CheckOrgDbRequest>(
				new CheckOrgDbRequest{
					UltimateSiteId = ultimateSiteId
				},
				x => new { UltimateSiteId = x.UltimateSiteId },
				x => new { Exists = x.Response.Exists, AccessibleDbLocations = x.Response.AccessibleDbLocations },
				authenticationToken: authenticationToken).Response.Exists;
        }

        /// <summary>
        /// Site-id-only variant that also returns the accessible location ids.
        /// </summary>
        public bool CheckOrgDbLegacy(
			string ultimateSiteId,
			out ICollection<Guid> accessibleDbLocations,
			string authenticationToken = null)
        {
			var res = m_client.Create<CheckOrgDbRequest>(
				new CheckOrgDbRequest{
					UltimateSiteId = ultimateSiteId
				},
				x => new { UltimateSiteId = x.UltimateSiteId },
				x => new { Exists = x.Response.Exists, AccessibleDbLocations = x.Response.AccessibleDbLocations },
				authenticationToken: authenticationToken).Response;

			// Same Id-only copy into a new array.
			accessibleDbLocations = res.AccessibleDbLocations.Select(x => x.Id).ToArray();
			return res.Exists;
        }

        /// <summary>
        /// Project checks send no repository id. The key alone is the request projection and the
        /// whole response is returned.
        /// </summary>
        public CheckProjectResponse CheckProject(Guid key, string authenticationToken = null)
        {
            return m_client.Create<CheckProjectRequest>(
                new CheckProjectRequest { Key = key },
                x => x.Key,
                x => x.Response,
				authenticationToken: authenticationToken).Response;
        }

        /// <summary>
        /// dxmId is sent as DxMatrixId, together with the notification flag, and this check is
        /// scoped to the given repository.
        /// </summary>
        public CheckDxMResponse CheckDxM(string repositoryId, Guid dxmId, bool isNotificationRequired, string authenticationToken = null)
        {
            return m_client.Create<CheckDxMRequest>(
                new CheckDxMRequest { DxMatrixId = dxmId, IsNotificationRequired = isNotificationRequired },
                x => new { DxMatrixId = x.DxMatrixId, IsNotificationRequired = x.IsNotificationRequired },
                x => x.Response,
                repositoryId,
                authenticationToken).Response;
        }

        /// <summary>
        /// Like CheckProject, but only the Exists flag is selected and returned.
        /// </summary>
        public bool CheckRepository(Guid key, string authenticationToken = null)
        {
            return m_client.Create<CheckRepositoryRequest>(
                new CheckRepositoryRequest { Key = key },
                x => x.Key,
                x => x.Response.Exists,
				authenticationToken: authenticationToken).Response.Exists;
        }

        /// <summary>
        /// Same request shape as CompressResponses except for CompressType, which here asks for the
        /// package documents file.
        /// </summary>
        public void CompressDocuments(string repositoryId, Guid packageId, string authenticationToken = null)
        {
            // The request projection sends the package id under the name Id, not the whole Package
            // stub.
            m_client.Create<CompressOperation>(
                new CompressOperation
                {
                    Package = new OutgoingPackage
                    {
                        Id = packageId
                    },
                    CompressType = BRIRIBEX.Model.Enum.CompressType.PackageDocumentsFile
                },
                x => new { Id = x.Package.Id, CompressType = x.CompressType },
                x => x.Package.Id,
                repositoryId,
                authenticationToken);
        }

        /// <summary>
        /// Differs from CompressDocuments only in the PackageResponsesFile compress type.
        /// </summary>
        public void CompressResponses(string repositoryId, Guid packageId, string authenticationToken = null)
        {
            m_client.Create<CompressOperation>(
                new CompressOperation
                {
                    Package = new OutgoingPackage
                    {
                        Id = packageId
                    },
                    CompressType = BRIRIBEX.Model.Enum.CompressType.PackageResponsesFile
                },
                x => new { Id = x.Package.Id, CompressType = x.CompressType },
                x => x.Package.Id,
                repositoryId,
                authenticationToken);
        }

        /// <summary>
        /// Carries the outcome of a compress run: the success flag, result blob uri, compress type,
        /// and an optional task id and error-log id, both null by default.
        /// </summary>
        public void CompressSubmit(
            string repositoryId,
            Guid packageId,
            bool success,
            string blobUri,
            BRIRIBEX.Model.Enum.CompressType compressType,
            Guid? taskId = null,
            string logErrorId = null,
            string authenticationToken = null)
        {
            // All six values are sent flat in the projection, with the package id under Id as in
            // the other compress calls.
            m_client.Create<CompressSubmitOperation>(
                new CompressSubmitOperation
                {
                    Package = new OutgoingPackage
                    {
                        Id = packageId
                    },
                    Success = success,
                    CompressType = compressType,
                    ResultBlobUri = blobUri,
                    TaskId = taskId,
                    LogErrorId = logErrorId
                },
                x => new { Id = x.Package.Id, Success = x.Success, CompressType = x.CompressType, ResultBlobUri = x.ResultBlobUri, TaskId = x.TaskId, LogErrorId = x.LogErrorId },
                x => x.Package.Id,
                repositoryId,
                authenticationToken);
        }

        #region Private Fields
        /// <summary>
        /// Backing cache for AcknowledgeIncomingPackageOperation; it stays null until that property
        /// is first read.
        /// </summary>
        private IAcknowledgeIncomingPackageOperationClass m_acknowledgeIncomingPackageOperation;

        /// <summary>
        /// Backing cache for CancelAnswerReviewRequestOperation, filled on first read.
        /// </summary>
        private ICancelAnswerReviewRequestOperationClass m_cancelAnswerReviewRequestOperationClass;

        private IDelegateIncomingPackageRecipientOperationClass m_delegateIncomingPackageRecipientOperationClass;

        private IGetCorrespondenceAnswerFileOperationClass m_getCorrespondenceAnswerFileOperation;

        private IGetCorrespondenceQuestionFileOperationClass m_getCorrespondenceQuestionFileOperation;

        private IDraftDraftPackageOperationClass m_getDraftPackageOperation;

        private IGetDraftPackageV2OperationClass m_getDraftPackageV2Operation;

        private IGetPossibleAnswerReviewersOperationClass m_getPossibleAnswerReviewersOperationClass;

        private IGetPossibleIncomingPackageRecipientsDelegatesOperationClass m_getPossibleIncomingPackageRecipientsDelegatesOperationClass;

        private IRequestAnswerReviewOperationClass m_requestAnswerReviewOperationClass;

        private ISaveCorrespondenceResponseClass m_saveCorrespondenceResponseOperationClass;

        private ISaveResponsesOperationClass m_saveResponsesOperation;

        private ISendCorrespondenceResponseClass m_sendCorrespondenceResponseOperationClass;

        private ISendQuestionAnswerReviewResponseOperationClass m_sendQuestionAnswerReviewResponseOperationClass;

        private ISendShareNotificationsOperationClass m_sendShareNotificationsOperation;

        private ISendTestNotificationOperationClass m_sendTestNotificationOperation;

        private IUploadEndOperationClass m_uploadEnd;

        /// <summary>
        /// The client that every method here sends its requests through; the cached operation
        /// objects are built with it too.
        /// </summary>
        protected WSGSharp.Client m_client;
        #endregion
    }
}
