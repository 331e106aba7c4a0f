using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using WSGSharp;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using BRIRIBEX.Model.Enum;
namespace BTSTypes
{
	public partial class Operations: IOperations
	{
		/// <summary>
		///  SaveRfiDraft
		/// </summary>
		/// <param name="repositoryId">The id of the repository to perform this action in</param>
		/// <param name="request">Request object</param>
		/// <param name="authenticationToken">The OAuth 2.0 access token or null</param>
		/// <returns>Newly created or existing package id</returns>
		public System.Guid SaveRfiDraft(string repositoryId, SaveRfiDraftRequest request, string authenticationToken = null)
		{
			var builder = m_client.CreateExpressionBuilder<SaveRfiDraftRequest>();
			if (request.Package == null)
			{
				if (!request.PackageId.HasValue)
				 	throw new Exception("Package not specified");
				builder.Add(request, x => new
				{
					PackageId = x.PackageId,
					Recipients = x.Recipients,
					RecipientsToDelete = x.RecipientsToDelete,
					Questions = x.Questions,
					QuestionsToEdit = x.QuestionsToEdit,
					QuestionsToDelete = x.QuestionsToDelete,
					TemplatableProperties = x.TemplatableProperties,
					Attachments = x.Attachments,
					AttachmentsToDelete = x.AttachmentsToDelete,
					Files = x.Files,
				});
			}
				
			else
			{
				builder.Add(request, x => new
				{
					Package = new
					{
						Id = x.Package.Id,
						ForwardedFromIncomingRfiId = x.Package.ForwardedFromIncomingRfiId,
						Code = x.Package.Code,
						Comment = x.Package.Comment,
						Name = x.Package.Name,
						ClassificationLabel = x.Package.ClassificationLabel,
						AcknowledgeDueActiveType = x.Package.AcknowledgeDueActiveType,
						AcknowledgeDueDaysAfterIssue = x.Package.AcknowledgeDueDaysAfterIssue,
						AcknowledgeDueDate = x.Package.AcknowledgeDueDate,
						AcknowledgeDueReminderDaysCount = x.Package.AcknowledgeDueReminderDaysCount,
						ResponseDueActiveType = x.Package.ResponseDueActiveType,
						ResponseDueDaysAfterIssue = x.Package.ResponseDueDaysAfterIssue,
						ResponseDueDate = x.Package.ResponseDueDate,
						ResponseDueReminderDaysCount = x.Package.ResponseDueReminderDaysCount,
						TemplateType = x.TemplateType,
						TemplateId = x.TemplateId,
					},
					Recipients = x.Recipients,
					RecipientsToDelete = x.RecipientsToDelete,
					Questions = x.Questions,
					QuestionsToEdit = x.QuestionsToEdit,
					QuestionsToDelete = x.QuestionsToDelete,
					TemplatableProperties = x.TemplatableProperties,
					Attachments = x.Attachments,
					AttachmentsToDelete = x.AttachmentsToDelete,
					Files = x.Files,
				});
				if (request.Package.Project != null)
				{
					builder.Add(request, x => new { Package = new { ProjectId = x.Package.Project.Id } });
				}
			}

			return m_client.Create(builder, x => x.Response.PackageId, repositoryId, authenticationToken).Response.PackageId;
		}

		/// <summary>
		/// Build an expression that can be used by WSGSharp to construct a web request that contains the SaveDraft arguments.
		/// </summary>
		/// <param name="request">Request object instance to use to construct the expression</param>
		/// <returns>Expression object ready to use with WSGSharp client instance</returns>
		private WSGSharp.IExpressionBuilder<SaveDraftRequest> BuildInExpression(SaveDraftRequest request)
		{
			var builder = m_client.CreateExpressionBuilder<SaveDraftRequest>();
			if (request.Package == null)
			{
				if (!request.PackageId.HasValue)
				 	throw new Exception("Package not specified");
				builder.Add(request, x => new
				{
					PackageId = x.PackageId,
					Folders = x.Folders,
					FoldersToDelete = x.FoldersToDelete,
					FoldersToRename = x.FoldersToRename,
					ItemsToMove = x.ItemsToMove,
					Items = x.Items,
					ItemsToDelete = x.ItemsToDelete,
					ItemsToUpdate = x.ItemsToUpdate,
					Attributes = x.Attributes,
					AttributesToDelete = x.AttributesToDelete,
					Files = x.Files,
					Recipients = x.Recipients,
					RecipientsToDelete = x.RecipientsToDelete,
				});
			}
				
			else
			{
				builder.Add(request, x => new
				{
					Package = new
					{
						Id = x.Package.Id,
						Name = x.Package.Name,
						Code = x.Package.Code,
						ClassificationLabel = x.Package.ClassificationLabel,
						Comment = x.Package.Comment,
						IssueDueDate = x.Package.IssueDueDate,
						IssueDueReminderDaysCount = x.Package.IssueDueReminderDaysCount,
						AcknowledgeDueActiveType = x.Package.AcknowledgeDueActiveType,
						AcknowledgeDueDate = x.Package.AcknowledgeDueDate,
						AcknowledgeDueDaysAfterIssue = x.Package.AcknowledgeDueDaysAfterIssue,
						AcknowledgeDueReminderDaysCount = x.Package.AcknowledgeDueReminderDaysCount,
						ResponseDueActiveType = x.Package.ResponseDueActiveType,
						ResponseDueDate = x.Package.ResponseDueDate,
						ResponseDueDaysAfterIssue = x.Package.ResponseDueDaysAfterIssue,
						ResponseDueReminderDaysCount = x.Package.ResponseDueReminderDaysCount,
						IsConfidential = x.Package.IsConfidential,
					},
					PurposeTemplate = x.Package.PurposeTemplate,
					Folders = x.Folders,
					FoldersToRename = x.FoldersToRename,
					FoldersToDelete = x.FoldersToDelete,
					ItemsToMove = x.ItemsToMove,
					Items = x.Items,
					ItemsToDelete = x.ItemsToDelete,
					ItemsToUpdate = x.ItemsToUpdate,
					Attributes = x.Attributes,
					AttributesToDelete = x.AttributesToDelete,
					Files = x.Files,
					Recipients = x.Recipients,
					RecipientsToDelete = x.RecipientsToDelete,
					TemplateType = x.TemplateType,
					TemplateId = x.TemplateId,
					AutoConsolidateForwardedResponses = x.AutoConsolidateForwardedResponses,
				});
				if (request.Package.Project != null)
				{
					builder.Add(request, x => new { Package = new { ProjectId = x.Package.Project.Id } });
				}
				if (request.Package.CoverLetterTemplate != null)
				{
					builder.Add(request, x => new { CoverLetterTemplate = x.Package.CoverLetterTemplate });
				}
				if (request.Package.PackageItemAttributeTemplatesSet != null)
				{
					builder.Add(request, x => new { PackageItemAttributeTemplatesSet = x.Package.PackageItemAttributeTemplatesSet });
				}
				if (request.Package.DxMatrixRow != null)
				{
					builder.Add(request, x => new { Package = new { DxMatrixRowId = x.Package.DxMatrixRow.Id } });
				}
			}

			return builder;
		}

		/// <summary>
		///  SaveDraft
		/// </summary>
		/// <param name="repositoryId">The id of the repository to perform this action in</param>
		/// <param name="request">Request object</param>
		/// <param name="authenticationToken">The OAuth 2.0 access token or null</param>
		/// <returns>Newly created or existing package id</returns>
		public System.Guid SaveDraft(string repositoryId, SaveDraftRequest request, string authenticationToken = null)
		{
			return m_client
				.Create(BuildInExpression(request), x => x.Response.PackageId, repositoryId, authenticationToken)
				.Response.PackageId
				;
		}


		/// <summary>
		/// Start SaveDraft operation
		/// </summary>
		/// <param name="repositoryId">The id of the repository to perform this action in</param>
		/// <param name="request">Request object</param>
		/// <param name="authenticationToken">The OAuth 2.0 access token or null</param>
		/// <returns>SaveDraft operation id</returns>
		public System.Guid SaveDraftBegin(string repositoryId, SaveDraftRequest request, string authenticationToken = null)
		{
			return m_client.StartAsyncOperation(repositoryId, request, BuildInExpression(request), authenticationToken);
		}
		/// <summary>
		/// Check for a previously started SaveDraft async operation completion
		/// </summary>
		/// <param name="processId">Operation id that is returned when SaveDraft operation had been started</param>
		/// <param name="response">SaveDraft operation response, if the operation had been completed</param>
		/// <param name="authenticationToken">The OAuth 2.0 access token or null</param>
		/// <returns>true if the operation has been completd, false otherwise</returns>
		public bool SaveDraftTryComplete(System.Guid processId, out System.Nullable<System.Guid> response, string authenticationToken = null)
		{
			response = default(System.Nullable<System.Guid>);
			var result = m_client.GetAsyncOperationResponse<SaveDraftRequest>(processId, x => x.Response.PackageId, authenticationToken);
			if (!result.Completed)
				return false;

			response = result.OperationRequest.Response.PackageId;
			return true;
		}

		/// <summary>
		/// SaveFileBindings
		/// </summary>
		/// <param name="repositoryId">The id of the repository to perform this action in</param>
		/// <param name="authenticationToken">The OAuth 2.0 access token or null</param>
		public SaveFileBindingsResponse SaveFileBindings(string repositoryId, SaveFileBindingsRequest request, string authenticationToken = null)
		{
			return m_client
				.Create(request, rqst => rqst, rqst => rqst.Response, repositoryId, authenticationToken)
				.Response;
		}

		/// <summary>
		/// SaveProjectParticipants
		/// </summary>
		/// <param name="repositoryId">The id of the repository to perform this action in</param>
		/// <param name="authenticationToken">The OAuth 2.0 access token or null</param>
		public SaveProjectParticipantsResponse SaveProjectParticipants(string repositoryId, SaveProjectParticipantsRequest request, string authenticationToken = null)
		{
			return m_client
				.Create(request, rqst => rqst, rqst => rqst.Response, repositoryId, authenticationToken)
				.Response;
		}

		/// <summary>
		/// Start SaveProjectParticipants operation
		/// </summary>
		/// <param name="repositoryId">The id of the repository to perform this action in</param>
		/// <param name="authenticationToken">The OAuth 2.0 access token or null</param>
		/// <returns>SaveProjectParticipants operation id</returns>
		public System.Guid SaveProjectParticipantsBegin(string repositoryId, SaveProjectParticipantsRequest request, string authenticationToken = null)
		{
			return m_client.StartAsyncOperation(repositoryId, request, rqst => rqst, authenticationToken);
		}
		/// <summary>
		/// Check for a previously started SaveProjectParticipants async operation completion
		/// </summary>
		/// <param name="repositoryId">The id of the repository to perform this action in</param>
		/// <param name="processId">Operation id that is returned when SaveProjectParticipants operation had been started</param>
		/// <param name="response">SaveProjectParticipants operation response, if the operation had been completed</param>
		/// <param name="authenticationToken">The OAuth 2.0 access token or null</param>
		/// <returns>true if the operation has been completd, false otherwise</returns>
		public bool SaveProjectParticipantsTryEnd(string repositoryId, System.Guid processId, out SaveProjectParticipantsResponse response, string authenticationToken = null)
		{
			var result = m_client.GetAsyncOperationResponse<SaveProjectParticipantsRequest>(repositoryId, processId, rqst => rqst.Response, authenticationToken);
			response = result.Completed ? result.OperationRequest.Response : default;
			return result.Completed;
		}

		/// <summary>
		/// Start and wait to complete asynchronous SaveProjectParticipants operation
		/// </summary>
		/// <param name="repositoryId">The id of the repository to perform this action in</param>
		/// <param name="authenticationToken">The OAuth 2.0 access token or null</param>
		/// <param name="getPollingInterval">Callback to tune the polling interval or null to use nex power of 2 semantics. Param value indicates the number of attempts since the operation start.</param>
		/// <param name="cancellationToken">The cancellation token to cancel the whole process.</param>
		/// <returns>SaveProjectParticipants operation response</returns>
		public async Task<SaveProjectParticipantsResponse> SaveProjectParticipantsWithPollingAsync(string repositoryId, SaveProjectParticipantsRequest request, string authenticationToken = null, Func<uint, TimeSpan> getPollingInterval = null, CancellationToken cancellationToken = default)
		{
			return await m_client.AsyncOperationExecuteAsync(repositoryId, request, rqst => rqst, rqst => rqst.Response, authenticationToken, getPollingInterval, cancellationToken).ConfigureAwait(false);
		}

		/// <summary>
		/// SaveQuestionAnswer
		/// </summary>
		/// <param name="repositoryId">The id of the repository to perform this action in</param>
		/// <param name="authenticationToken">The OAuth 2.0 access token or null</param>
		public void SaveQuestionAnswer(string repositoryId, System.Guid answerId, string text, bool prelim, System.Collections.Generic.ICollection<AttachmentToAdd> added, System.Collections.Generic.ICollection<AttachmentToRemove> removed, System.Collections.Generic.ICollection<Property> propertiesToCreateOrUpdate, System.Collections.Generic.ICollection<System.Guid> propertiesToDelete, string authenticationToken = null)
		{
			m_client
				.Create(new SaveQuestionAnswerOperation
				{
					AnswerId = answerId,
					Text = text,
					IsPreliminary = prelim,
					AddedAttachments = added,
					RemovedAttachments = removed,
					PropertiesToCreateOrUpdate = propertiesToCreateOrUpdate,
					PropertiesToDelete = propertiesToDelete
				}, x => new
				{
					AnswerId = x.AnswerId,
					Text = x.Text,
					IsPreliminary = x.IsPreliminary,
					AddedAttachments = x.AddedAttachments,
					RemovedAttachments = x.RemovedAttachments,
					PropertiesToCreateOrUpdate = x.PropertiesToCreateOrUpdate,
					PropertiesToDelete = x.PropertiesToDelete
				}, repositoryId, authenticationToken);
		}

		/// <summary>
		/// SaveResponses
		/// </summary>
		public ISaveResponsesOperationClass SaveResponsesOperation
		{
			get { return m_saveResponsesOperation ?? (m_saveResponsesOperation = new SaveResponsesOperationClass(m_client)); }
		}

		/// <summary>
		/// SaveResponses
		/// </summary>
		/// <param name="repositoryId">The id of the repository to perform this action in</param>
		/// <param name="authenticationToken">The OAuth 2.0 access token or null</param>
		public void SaveResponses(string repositoryId, System.Guid packageId, System.Collections.Generic.ICollection<ResponseChangeSet> added = default, System.Collections.Generic.ICollection<ResponseChangeSet> removed = default, System.Collections.Generic.ICollection<ResponseChangeSet> modified = default, System.Collections.Generic.ICollection<ForwardedResponseCommitment> forwardedResponses = null, string authenticationToken = null)
		{
			var request = new SaveResponsesOperationRequest
			{
				IncomingPackage = new IncomingPackage { Id = packageId },
				AddedAttachments = added,
				RemovedAttachments = removed,
				ModifiedResponses = modified,
				ForwardedResponses = forwardedResponses
			};

			var response = m_client
				.Create(request, x => new
				{
					IncomingPackage = x.IncomingPackage,
					AddedAttachments = x.AddedAttachments,
					RemovedAttachments = x.RemovedAttachments,
					ModifiedResponses = x.ModifiedResponses,
					ForwardedResponses = x.ForwardedResponses
				}, x => new
				{
					Response = x.Response
				}, repositoryId, authenticationToken).Response;
		}

		/// <summary>
		/// Start SaveResponses asynchronous operation
		/// </summary>
		/// <param name="repositoryId">The id of the repository to perform this action in</param>
		/// <param name="authenticationToken">The OAuth 2.0 access token or null</param>
		/// <returns>SaveResponses operation id</returns>
		public System.Guid SaveResponsesStart(string repositoryId, System.Guid packageId, System.Collections.Generic.ICollection<ResponseChangeSet> added = null, System.Collections.Generic.ICollection<ResponseChangeSet> removed = null, System.Collections.Generic.ICollection<ResponseChangeSet> modified = null, System.Collections.Generic.ICollection<ForwardedResponseCommitment> forwardedResponses = null, string authenticationToken = null)
		{
			var operationRequest = new SaveResponsesOperationRequest
			{
				IncomingPackage = new IncomingPackage { Id = packageId },
				AddedAttachments = added,
				RemovedAttachments = removed,
				ModifiedResponses = modified,
				ForwardedResponses = forwardedResponses
			};

			return m_client.StartAsyncOperation(repositoryId, operationRequest, x => new
			{
				IncomingPackage = x.IncomingPackage,
				AddedAttachments = x.AddedAttachments,
				RemovedAttachments = x.RemovedAttachments,
				ModifiedResponses = x.ModifiedResponses,
				ForwardedResponses = x.ForwardedResponses
			}, authenticationToken);
		}


		/// <summary>
		/// Check for asynchronous operation completion
		/// </summary>
		/// <param name="processId">Operation to query</param>
		/// <param name="authenticationToken">The OAuth 2.0 access token or null</param>
		/// <returns>bool</returns>
		public bool SaveResponsesEnd(System.Guid processId, string authenticationToken = null)
		{
			var asyncResponse = m_client.GetAsyncOperationResponse<SaveResponsesOperationRequest>(processId, x => x, authenticationToken);

			if (!asyncResponse.Completed)
				return false;

			return true;
		}

		/// <summary>
		/// SendCorrespondenceResponse
		/// </summary>
		public ISendCorrespondenceResponseClass SendCorrespondenceResponse
		{
			get { return m_sendCorrespondenceResponseOperationClass ?? (m_sendCorrespondenceResponseOperationClass = new SendCorrespondenceResponseClass(m_client)); }
		}

		/// <summary>
		/// SendForReview
		/// </summary>
		/// <param name="repositoryId">The id of the repository to perform this action in</param>
		/// <param name="authenticationToken">The OAuth 2.0 access token or null</param>
		public void SendForReview(string repositoryId, System.Guid id, System.Guid participantId, string comment, string authenticationToken = null)
		{
			m_client
				.Create(new SendForReviewOperation
				{
					PackageId = id,
					ProjectParticipantId = participantId,
					Comment = comment,
				}, repositoryId, authenticationToken);
		}

		/// <summary>
		/// SendQuestionAnswer
		/// </summary>
		/// <param name="repositoryId">The id of the repository to perform this action in</param>
		/// <param name="authenticationToken">The OAuth 2.0 access token or null</param>
		public void SendQuestionAnswer(string repositoryId, System.Guid questionRecipientAnswerId, string authenticationToken = null)
		{
			m_client.Create(new SendQuestionAnswerOperation() { IncomingRFIQuestionRecipientAnswer = new IncomingRfiQuestionRecipientAnswer { Id = questionRecipientAnswerId } }, x => x.IncomingRFIQuestionRecipientAnswer, x => x.IncomingRFIQuestionRecipientAnswer.Id, repositoryId, authenticationToken);
		}

		/// <summary>
		/// SendQuestionAnswerReaction
		/// </summary>
		/// <param name="repositoryId">The id of the repository to perform this action in</param>
		/// <param name="authenticationToken">The OAuth 2.0 access token or null</param>
		public void SendQuestionAnswerReaction(string repositoryId, System.Guid questionAnswerId, BRIRIBEX.Model.Enum.PackageQuestionAnswerReactionType reactionType, string reactionText = default, string authenticationToken = null)
		{
			m_client.Create(new SendQuestionAnswerReactionOperation() { OutgoingRFIQuestionAnswer = new OutgoingRFIQuestionAnswer { Id = questionAnswerId }, ReactionType = reactionType, ReactionText = reactionText }, x => new { OutgoingRFIQuestionAnswer = x.OutgoingRFIQuestionAnswer, ReactionType = x.ReactionType, ReactionText = x.ReactionText }, x => x.OutgoingRFIQuestionAnswer.Id, repositoryId, authenticationToken);
		}

		/// <summary>
		/// SendQuestionAnswerReactionV2
		/// </summary>
		/// <param name="repositoryId">The id of the repository to perform this action in</param>
		/// <param name="authenticationToken">The OAuth 2.0 access token or null</param>
		public void SendQuestionAnswerReactionV2(string repositoryId, System.Guid questionAnswerId, BRIRIBEX.Model.Enum.PackageQuestionAnswerReactionType reactionType, string reactionText = default, System.Nullable<System.DateTime> newResponseDueDate = default, string authenticationToken = null)
		{
			m_client.Create(new SendQuestionAnswerReactionV2Operation() { OutgoingRFIQuestionAnswer = new OutgoingRFIQuestionAnswer { Id = questionAnswerId }, ReactionType = reactionType, ReactionText = reactionText, NewResponseDueDate = newResponseDueDate }, x => new { OutgoingRFIQuestionAnswer = x.OutgoingRFIQuestionAnswer, ReactionType = x.ReactionType, ReactionText = x.ReactionText, NewResponseDueDate = x.NewResponseDueDate }, x => x.OutgoingRFIQuestionAnswer.Id, repositoryId, authenticationToken);
		}

		/// <summary>
		/// SendQuestionAnswerReviewResponse
		/// </summary>
		public ISendQuestionAnswerReviewResponseOperationClass SendQuestionAnswerReviewResponseOperation
		{
			get { return m_sendQuestionAnswerReviewResponseOperationClass ?? (m_sendQuestionAnswerReviewResponseOperationClass = new SendQuestionAnswerReviewResponseOperationClass(m_client)); }
		}

		/// <summary>
		/// SendResponses
		/// </summary>
		/// <param name="repositoryId">The id of the repository to perform this action in</param>
		/// <param name="authenticationToken">The OAuth 2.0 access token or null</param>
		public System.Collections.Generic.IEnumerable<IncomingPackageItemResponse> SendResponses(string repositoryId, System.Guid packageId, System.Collections.Generic.IEnumerable<System.Guid> responseIds = null, string authenticationToken = null)
		{
			var operation = new SendResponsesOperation()
			{
				IncomingPackage = new IncomingPackage { Id = packageId },
				Responses = responseIds?.Select(x => new IncomingPackageItemResponse { Id = x }).ToList()
			};
			return m_client
				.Create(operation, x => new { IncomingPackage = x.IncomingPackage, Responses = x.Responses }, x => new { Response = x.Response, Responses = x.Response.Responses }, repositoryId, authenticationToken).Response.Responses;
		}

		/// <summary>
		/// SendShareNotifications
		/// </summary>
		public ISendShareNotificationsOperationClass SendShareNotificationsOperation
		{
			get { return m_sendShareNotificationsOperation ?? (m_sendShareNotificationsOperation = new SendShareNotificationsOperationClass(m_client)); }
		}

		/// <summary>
		/// SendTestNotification
		/// </summary>
		public ISendTestNotificationOperationClass SendTestNotificationOperation
		{
			get { return m_sendTestNotificationOperation ?? (m_sendTestNotificationOperation = new SendTestNotificationOperationClass(m_client)); }
		}

		/// <summary>
		/// SetExtractFilesErrorProcessed
		/// </summary>
		/// <param name="repositoryId">The id of the repository to perform this action in</param>
		/// <param name="authenticationToken">The OAuth 2.0 access token or null</param>
		public void SetExtractFilesErrorProcessed(string repositoryId, System.Guid packageId, string logErrorId, string authenticationToken = null)
		{
			m_client.Create(new SetExtractFilesErrorProcessedRequest() { Package = new OutgoingPackage { Id = packageId }, LogErrorId = logErrorId }, x => new { Package = x.Package, LogErrorId = x.LogErrorId }, repositoryId, authenticationToken);
		}

		/// <summary>
		/// ReorderProjectPurposeResponses
		/// </summary>
		/// <param name="repositoryId">The id of the repository to perform this action in</param>
		/// <param name="authenticationToken">The OAuth 2.0 access token or null</param>
		public System.Collections.Generic.IEnumerable<System.Guid> ReorderProjectPurposeResponses(string repositoryId, System.Collections.Generic.IEnumerable<System.Guid> entities, string authenticationToken = null)
		{
			var result = Reorder(repositoryId, entities.Select(x => new ProjectPurposeResponse { Id = x, Purpose = new ProjectPurpose { Id = Guid.Empty, Project = new Project { Id = Guid.Empty } } }), authenticationToken);

			return result.Select(x => x.Id);
		}

	}

}
