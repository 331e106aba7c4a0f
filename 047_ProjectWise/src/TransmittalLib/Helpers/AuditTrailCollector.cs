/*
 * Turns a package's raw audit rows into display records for a history view, with localized action
 * names and multi-line detail text. CreateModel sorts the rows by time and feeds each one, in that
 * order, through CreateAuditTrailRow, which deserializes the payload and dispatches on its runtime
 * type to one of the Create*Details builders. All builders share a single
 * AuditTrailDetailsContext. Earlier rows register item, file, folder and recipient names, and save
 * states, in that context, and later rows use them to resolve ids and to describe a draft save as
 * a diff against the previous save. Rows that belong to an issue started by StartIssue are folded
 * into that issue's record instead of producing records of their own.
 */
using BRIRIBEX.Audit;
using BRIRIBEX.Model.Enum;
using ProjectWise.Deliverables.Management.Client.Managed.Properties;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace TransmittalLib.Helpers
{
	/// <summary>
	/// Holds no static state, so every piece of cross-row memory lives in the
	/// AuditTrailDetailsContext passed to each call. Two separate CreateModel calls therefore never
	/// influence each other.
	/// </summary>
	public static class AuditTrailCollector
	{
		/// <summary>
		/// Maps an operation to its localized action label. Any value without a case, including an
		/// undefined numeric value, falls back to the enum's own ToString text.
		/// </summary>
		internal static string GetOperationName(AuditOperationType auditOperationType)
		{
			switch (auditOperationType)
			{
			case AuditOperationType.SaveDraft:
				return Resources.Operation_SaveDraft;
			case AuditOperationType.CreateDraft:
				return Resources.Operation_CreateDraft;
			case AuditOperationType.SaveRfiDraft:
				return Resources.Operation_SaveRfiDraft;
			case AuditOperationType.CreateRfiDraft:
				return Resources.Operation_CreateRfiDraft;
			case AuditOperationType.DeleteDraft:
				return Resources.Operation_DeleteDraft;
			case AuditOperationType.SendForReview:
				return Resources.Operation_SendForReview;
			case AuditOperationType.RejectReview:
				return Resources.Operation_RejectReview;
			case AuditOperationType.SubmitCoverLetter:
				return Resources.Operation_SubmitCoverLetter;
			case AuditOperationType.SubmitCompressedContent:
				return Resources.Operation_SubmitCompressedContent;
			case AuditOperationType.ChangeIssueStatus:
				return Resources.Operation_ChangeIssueStatus;
			case AuditOperationType.StartIssue:
				return Resources.Operation_StartIssue;
			case AuditOperationType.CancellingIssue:
				return Resources.Operation_CancellingIssue;
			case AuditOperationType.CanceledIssue:
				return Resources.Operation_CanceledIssue;
			case AuditOperationType.CancelIssueFailed:
				return Resources.Operation_CancelIssueFailed;
			case AuditOperationType.DraftToIssuedPackage:
				return Resources.Operation_DraftToIssuedPackage;
			case AuditOperationType.ReceivePackageAcknowledge:
				return Resources.Operation_ReceivePackageAcknowledge;
			case AuditOperationType.SendPackage:
				return Resources.Operation_SendPackage;
			case AuditOperationType.ReceiveIncomingPackage:
				return Resources.Operation_ReceiveIncomingPackage;
			case AuditOperationType.RejectPackage:
				return Resources.Operation_RejectPackage;
			case AuditOperationType.RecallPackage:
				return Resources.Operation_RecallPackage;
			case AuditOperationType.AddAdditionalReviewers:
				return Resources.Operation_AddAdditionalReviewers;
			case AuditOperationType.AddAnswerAdvisors:
				return Resources.Operation_AddAnswerAdvisors;
			case AuditOperationType.RemoveAdditionalReviewers:
				return Resources.Operation_RemoveAdditionalReviewers;
			case AuditOperationType.RemoveAnswerAdvisors:
				return Resources.Operation_RemoveAnswerAdvisors;
			case AuditOperationType.ForwardRfi:
				return Resources.Operation_ForwardRfi;
			case AuditOperationType.AnswerRfiQuestion:
				return Resources.Operation_AnswerRfiQuestion;
			case AuditOperationType.AdvisoryAnswer:
				return Resources.Operation_AdvisoryAnswer;
			case AuditOperationType.AcceptRfiAnswer:
				return Resources.Operation_AcceptRfiAnswer;
			case AuditOperationType.RejectRfiAnswer:
				return Resources.Operation_RejectRfiAnswer;
			case AuditOperationType.SavedRfiAnswer:
				return Resources.Operation_SavedRfiAnswer;
			case AuditOperationType.Respond:
				return Resources.Operation_Respond;
			case AuditOperationType.AdditionalReviewerRespond:
				return Resources.Operation_AdditionalReviewerRespond;
			case AuditOperationType.FinalResponse:
				return Resources.Operation_FinalResponse;
			case AuditOperationType.SaveResponse:
				return Resources.Operation_SaveResponse;
			case AuditOperationType.Archive:
				return Resources.Operation_Archive;
			case AuditOperationType.Unarchive:
				return Resources.Operation_Unarchive;
			case AuditOperationType.UnlockResponse:
				return Resources.Operation_UnlockResponse;
			case AuditOperationType.DownloadResponse:
				return Resources.Operation_DownloadResponse;
			case AuditOperationType.DownloadContents:
				return Resources.Operation_DownloadContents;
			case AuditOperationType.DownloadRFIQuestionFile:
				return Resources.Operation_DownloadRFIQuestionFile;
			case AuditOperationType.DownloadRFIAnswerFile:
				return Resources.Operation_DownloadRFIAnswerFile;
			case AuditOperationType.ImportContents:
				return Resources.Operation_ImportContents;
			case AuditOperationType.ImportResponses:
				return Resources.Operation_ImportResponses;
			case AuditOperationType.Invite_Deleted:
				return Resources.Operation_Invite_Deleted;
			case AuditOperationType.Invite_Rejected:
				return Resources.Operation_Invite_Rejected;
			case AuditOperationType.New_Invite_Sent:
				return Resources.Operation_New_Invite_Sent;
			case AuditOperationType.Invite_Accepted:
				return Resources.Operation_Invite_Accepted;
			default:
				return auditOperationType.ToString();
			}
		}

		/// <summary>
		/// Builds the display record for one audit row, or returns null when the row must not
		/// appear on its own. A null return can mean the row was folded into the open issue record,
		/// or that it is a suppressed operation. Because it reads and writes
		/// context.CurrentIssueOperation and relies on detail builders that update the context, it
		/// must be called once per row in ascending time order, as CreateModel does.
		/// </summary>
		internal static AuditTrailRecord CreateAuditTrailRow(BTSTypes.Operations.PackageAuditRecord row, AuditTrailDetailsContext context)
		{
			// Receives the deserialized payload so the issue-status and acknowledgement branches
			// below can inspect it without deserializing a second time.
			object details;
			string auditTrailDetails = CreateAuditTrailDetails(row, context, out details);
			// While an issue record is open, which happens after a StartIssue row and before a
			// closing row, the following rows feed that record instead of producing records of
			// their own.
			if (context.CurrentIssueOperation != null)
			{
				// First pass: each of these operations appends its non-empty detail text to the
				// open issue record on a new line. If the record has no details yet, the text
				// replaces the empty string that the StartIssue branch left there.
				switch (row.Operation)
				{
				case AuditOperationType.SubmitCoverLetter:
				case AuditOperationType.SubmitCompressedContent:
				case AuditOperationType.CanceledIssue:
				case AuditOperationType.CancelIssueFailed:
				case AuditOperationType.DraftToIssuedPackage:
				case AuditOperationType.SendPackage:
					if (!string.IsNullOrEmpty(auditTrailDetails))
					{
						if (string.IsNullOrEmpty(context.CurrentIssueOperation.Details))
						{
							context.CurrentIssueOperation.Details = auditTrailDetails;
						}
						else
						{
							context.CurrentIssueOperation.Details += string.Format("{0}{1}", Environment.NewLine, auditTrailDetails);
						}
					}
					break;
				}
				// Second pass: decides whether the row closes the issue group and whether it is
				// hidden. For CanceledIssue and CancelIssueFailed, the text just appended is
				// replaced by a fixed status label. Operations not listed here fall through and
				// still produce their own record while the group stays open.
				switch (row.Operation)
				{
				// A completed cancellation overwrites the accumulated details with the cancelled
				// label, then clears CurrentIssueOperation so later rows are no longer grouped.
				case AuditOperationType.CanceledIssue:
					context.CurrentIssueOperation.Details = Resources.Operation_CanceledIssue;
					context.CurrentIssueOperation = null;
					return null;
				case AuditOperationType.CancelIssueFailed:
					context.CurrentIssueOperation.Details = Resources.Operation_CancelIssueFailed;
					context.CurrentIssueOperation = null;
					return null;
				// The status change that ends an issue. The record is only relabelled when the
				// payload really is a PackageIssue.
				case AuditOperationType.ChangeIssueStatus:
					{
						PackageIssue packageIssue = details as PackageIssue;
						if (packageIssue != null)
						{
							// NotIssued marks the issue as cancelled but returns before
							// CurrentIssueOperation is cleared. The group therefore stays open,
							// and later grouped rows can still append to it or overwrite it.
							if (packageIssue.IssueStatus == IssueStatus.NotIssued)
							{
								context.CurrentIssueOperation.Details = Resources.Operation_CanceledIssue;
								return null;
							}
							// A successful issue renames the grouped record's action. Any other
							// status leaves the action unchanged, and the group is closed below.
							if (packageIssue.IssueStatus == IssueStatus.Issued)
							{
								context.CurrentIssueOperation.Action = Resources.Operation_Issue;
							}
						}
						context.CurrentIssueOperation = null;
						return null;
					}
				// These progress rows already contributed their text in the first pass, and
				// CancellingIssue contributes nothing. All of them are hidden while an issue is
				// open. When no issue is open they reach the general path below and become
				// ordinary records.
				case AuditOperationType.SubmitCoverLetter:
				case AuditOperationType.SubmitCompressedContent:
				case AuditOperationType.CancellingIssue:
				case AuditOperationType.DraftToIssuedPackage:
				case AuditOperationType.SendPackage:
					return null;
				}
			}
			// Applies whether or not an issue group is open.
			switch (row.Operation)
			{
			// These two numeric operation values are always dropped from the history.
			case (AuditOperationType)44:
			case (AuditOperationType)45:
				return null;
			// For acknowledgements, the recipient's full name from the payload replaces the row's
			// Name, so the record shows who acknowledged. This mutates the input row, and only a
			// non-empty name is used.
			case AuditOperationType.ReceivePackageAcknowledge:
				{
					RecipientAcknowledged recipientAcknowledged = details as RecipientAcknowledged;
					if (recipientAcknowledged != null && !string.IsNullOrEmpty(recipientAcknowledged.RecipientFullName))
					{
						row.Name = recipientAcknowledged.RecipientFullName;
					}
					break;
				}
			}
			// A row named "<system>" shows the localized system label only when it has no account
			// id, or an empty one. A "<system>" row that carries a real account id keeps the raw
			// name. Any other name passes through unchanged.
			string userName = ((!("<system>" == row.Name)) ? row.Name : ((row.AccountId.HasValue && !(Guid.Empty == row.AccountId)) ? row.Name : Resources.History_System));
			AuditTrailRecord auditTrailRecord = new AuditTrailRecord(userName, row.Time, row.Operation, auditTrailDetails);
			// A StartIssue record becomes the open group that later issue rows append to. Its own
			// detail text is discarded so that only the grouped rows' text accumulates.
			if (row.Operation == AuditOperationType.StartIssue)
			{
				context.CurrentIssueOperation = auditTrailRecord;
				auditTrailRecord.Details = "";
			}
			else if (row.Operation == AuditOperationType.FinalResponse)
			{
				// Appending "+" makes a FinalResponse record's sort key differ from the key of any
				// record at the same time. When keys are compared as strings, the longer key with
				// the same prefix sorts after it.
				auditTrailRecord.TimeSortKey += "+";
			}
			return auditTrailRecord;
		}

		/// <summary>
		/// Deserializes the row payload by its DataType and picks a detail builder from the
		/// payload's runtime type. The first matching check wins, so a more derived type must be
		/// tested before its base. For example, both RFI file downloads are tested before
		/// DownloadContent. A null payload, or a type with no check, yields an empty string. The
		/// payload is also returned through details for the caller.
		/// </summary>
		internal static string CreateAuditTrailDetails(BTSTypes.Operations.PackageAuditRecord row, AuditTrailDetailsContext context, out object details)
		{
			details = AuditDataDeserializer.Deserialize(row.DataType, row.Data);
			if (details is SaveDraft)
			{
				return CreateSaveDraftDetails(details as SaveDraft, context);
			}
			if (details is SaveRFIDraft)
			{
				return CreateSaveDraftDetails(details as SaveRFIDraft, context);
			}
			// A single payload type serves both sending for review and rejecting a review. The
			// operation decides whether the recipient email or the review comment is shown.
			if (details is PackageForReview)
			{
				if (row.Operation == AuditOperationType.SendForReview)
				{
					return string.Format(Resources.Review_Sent_To, (details as PackageForReview).SentForReviewToEmail);
				}
				return string.Format(Resources.Review_Comment, (details as PackageForReview).ReviewComment);
			}
			if (details is SendRFI)
			{
				return CreateSendPackageDetails((details as SendRFI).Success, (details as SendRFI).Recipients, context);
			}
			if (details is SendTransmittal)
			{
				return CreateSendPackageDetails((details as SendTransmittal).Success, (details as SendTransmittal).Recipients, context);
			}
			// The status label produced here is only seen when no issue group is open. Inside a
			// group, ChangeIssueStatus returns null in CreateAuditTrailRow and its text is
			// discarded.
			if (details is PackageIssue)
			{
				return CreatePackageIssueStatusDetails(details as PackageIssue);
			}
			if (details is SubmitFile)
			{
				return CreateSubmitFileDetails(details as SubmitFile);
			}
			if (details is RecipientAcknowledged)
			{
				return CreateRecipientAcknowledgedDetails(details as RecipientAcknowledged);
			}
			// Receiving a transmittal also registers the package's item names in the context.
			// Responses and unlocks later in the timeline need them to resolve item ids to names.
			if (details is ReceiveTransmittal)
			{
				return CreateReceiveTransmittalDetails(details as ReceiveTransmittal, context);
			}
			if (details is ReceiveRfi)
			{
				return CreateReceiveTransmittalDetails(details as ReceiveRfi);
			}
			if (details is DraftToIssuedPackage)
			{
				return "";
			}
			if (details is RejectPackage)
			{
				return CreateRejectPackageDetails(details as RejectPackage);
			}
			if (details is RecallPackage)
			{
				return CreateRecallPackageDetails(details as RecallPackage);
			}
			if (details is AddAdditionalReviewers)
			{
				return CreateAdditionalReviewerDetails(context, details as AddAdditionalReviewers);
			}
			if (details is AddAnswerAdvisor)
			{
				return CreateAdditionalReviewerDetails(context, details as AddAnswerAdvisor);
			}
			if (details is RemovePackageReviewers)
			{
				return CreateAdditionalReviewerDetails(details as RemovePackageReviewers);
			}
			if (details is ForwardRFI)
			{
				return CreateForwardRFIDetails(details as ForwardRFI, context);
			}
			if (details is AnswerReaction)
			{
				return CreateAnswerReactionDetails(details as AnswerReaction, context);
			}
			if (details is Answer)
			{
				return CreateAnswerDetails(row.Operation, details as Answer, context);
			}
			// The same Response payload is logged for both saving and submitting a response.
			// SaveResponse lists every item with its comment and attachments, while the other
			// operations group items by response type. Both pass the row's user name into the
			// first line.
			if (details is Response)
			{
				if (row.Operation == AuditOperationType.SaveResponse)
				{
					return CreateSavedResponseDetails(row.Name, details as Response, context);
				}
				return CreateResponseDetails(row.Name, details as Response, context);
			}
			if (details is FinalResponse)
			{
				return Resources.History_FinalResponseReceived;
			}
			// Archive and unarchive share one payload type, and the IsArchived flag chooses the
			// wording.
			if (details is ArchivePackage)
			{
				if (!(details as ArchivePackage).IsArchived)
				{
					return Resources.History_Unarchive;
				}
				return Resources.History_Archive;
			}
			if (details is UnlockResponse)
			{
				return CreateUnlockResponseDetails(details as UnlockResponse, context);
			}
			// Both RFI file download types are handled before the general DownloadContent check. A
			// plain content download produces no detail text.
			if (details is DownloadRFIQuestionFile)
			{
				return CreateDownloadContentDetails(details as DownloadContent, context, Resources.History_DownloadRFIQuestionFile);
			}
			if (details is DownloadRFIAnswerFile)
			{
				return CreateDownloadAnswerAttachmentDetails(details as DownloadRFIAnswerFile, context);
			}
			if (details is DownloadContent)
			{
				return "";
			}
			if (details is ImportContent)
			{
				return string.Format(Resources.History_ImportContentsTo, (details as ImportContent).TargetPath);
			}
			if (details is ImportResponses)
			{
				return string.Format(Resources.History_ImportResponsesTo, (details as ImportResponses).TargetPath);
			}
			if (details is InviteDeletedBySender)
			{
				return string.Format(Resources.History_Invite_Deleted, (details as InviteDeletedBySender).RecipientEmail);
			}
			if (details is InviteRejectedByRecipient)
			{
				return Resources.History_Invite_Rejected;
			}
			if (details is NewInviteSentToRecipient)
			{
				return string.Format(Resources.History_New_Invite_Sent, (details as NewInviteSentToRecipient).RecipientEmail);
			}
			if (details is InviteAcceptedByRecipient)
			{
				return Resources.History_Invite_Accepted;
			}
			return "";
		}

		/// <summary>
		/// Produces the downloaded file line, plus an iteration line only when AnswerIteration is
		/// positive. An iteration of 0 adds nothing.
		/// </summary>
		private static string CreateDownloadAnswerAttachmentDetails(DownloadRFIAnswerFile answerFile, AuditTrailDetailsContext context)
		{
			List<string> detailLines = new List<string>();
			detailLines.Add(CreateDownloadContentDetails(answerFile, context, Resources.History_DownloadRFIAnswerFile));
			if (answerFile.AnswerIteration > 0)
			{
				detailLines.Add(string.Format(Resources.History_AnswerIteration, answerFile.AnswerIteration));
			}
			return string.Join(Environment.NewLine, detailLines.ToArray());
		}

		/// <summary>
		/// Formats the file name into the caller's resource format, so one helper serves both
		/// question-file and answer-file downloads.
		/// </summary>
		private static string CreateDownloadContentDetails(DownloadContent downloadContent, AuditTrailDetailsContext context, string format)
		{
			return string.Format(format, downloadContent.FileName);
		}

		/// <summary>
		/// Resolves the item id through the names registered by earlier receive or draft rows, and
		/// shows the raw id when the item is unknown. Parses the stored recipient info with
		/// ExternalRecipientInfo.GetObject to get the full name.
		/// </summary>
		private static string CreateUnlockResponseDetails(UnlockResponse unlockResponse, AuditTrailDetailsContext context)
		{
			List<string> detailLines = new List<string>();
			string item = context.ItemNames.ContainsKey(unlockResponse.PackageItemId) ? context.ItemNames[unlockResponse.PackageItemId] : unlockResponse.PackageItemId.ToString();
			ExternalRecipientInfo recipientInfo = ExternalRecipientInfo.GetObject(unlockResponse.RecipientInfo);
			detailLines.Add(string.Format(Resources.History_Unlocked, item, recipientInfo.FullName));
			return string.Join(Environment.NewLine, detailLines.ToArray());
		}

		/// <summary>
		/// Output starts with a line naming the responder, final or interim and advisory or not. A
		/// pending-count line follows when responses remain. Then comes one line per response type,
		/// listing the names of the items that received it, such as "&lt;Approved label&gt;: Item
		/// A, Item B".
		/// </summary>
		private static string CreateResponseDetails(string userName, Response response, AuditTrailDetailsContext context)
		{
			List<string> detailLines = new List<string>();
			string format;
			// Only an explicit count of 0 selects the final wording. A null count compares unequal
			// to 0, so null gets the interim wording but no pending-count line, because the next
			// check requires a value above 0.
			if (response.PendingResponseCount == 0)
			{
				format = (response.IsAdvisory ? Resources.History_FinalAdvisoryResponse : Resources.History_FinalResponse);
			}
			else
			{
				format = (response.IsAdvisory ? Resources.History_AdvisoryResponse : Resources.History_Response);
			}
			detailLines.Add(string.Format(format, userName));
			if (response.PendingResponseCount.HasValue && response.PendingResponseCount > 0)
			{
				detailLines.Add(string.Format(Resources.History_ResponsesPending, response.PendingResponseCount));
			}
			// Groups item names by response type, so three items with two types give two lines.
			// Names fall back to the item id when no earlier row registered the item.
			Dictionary<ResponseType, List<string>> responseTypeNames = new Dictionary<ResponseType, List<string>>();
			foreach (ItemResponse itemResponse in response.ItemResponses)
			{
				if (!responseTypeNames.ContainsKey(itemResponse.ResponseType.Type))
				{
					responseTypeNames.Add(itemResponse.ResponseType.Type, new List<string>());
				}
				string itemName = (context.ItemNames.ContainsKey(itemResponse.PackageItemId) ? context.ItemNames[itemResponse.PackageItemId] : itemResponse.PackageItemId.ToString());
				responseTypeNames[itemResponse.ResponseType.Type].Add(itemName);
			}
			foreach (KeyValuePair<ResponseType, List<string>> nameItem in responseTypeNames)
			{
				string responseTypeLabel = GetResponseTypeLabel(nameItem.Key);
				// Types with no label, such as pending or unknown values, are left out of the
				// summary entirely, because allowPending defaults to false.
				if (responseTypeLabel != null)
				{
					detailLines.Add(string.Format("{0}: {1}", responseTypeLabel, string.Join(", ", nameItem.Value.ToArray())));
				}
			}
			return string.Join(Environment.NewLine, detailLines.ToArray());
		}

		/// <summary>
		/// Returns the localized label for the six concrete response types. Any other value returns
		/// null, unless allowPending is set, in which case the pending label is returned. Callers
		/// use the null to skip a line.
		/// </summary>
		private static string GetResponseTypeLabel(ResponseType responseType, bool allowPending = false)
		{
			switch (responseType)
			{
			case ResponseType.Approved:
				return Resources.Response_Approved;
			case ResponseType.ApprovedWithComments:
				return Resources.Response_ApprovedWithComments;
			case ResponseType.ReviseResubmit:
				return Resources.Response_ReviseResubmit;
			case ResponseType.Rejected:
				return Resources.Response_Rejected;
			case ResponseType.WillNotRespond:
				return Resources.Response_WillNotRespond;
			case ResponseType.CommentOnly:
				return Resources.Response_CommentOnly;
			default:
				if (!allowPending)
				{
					return null;
				}
				return Resources.Response_Pending;
			}
		}

		/// <summary>
		/// Lists every item of a saved response on its own line. Each line holds the item name,
		/// then "; "-separated parts: the response label, which may be the pending label, the
		/// comment if it is not blank, and the attachment names if there are any. An item with no
		/// comment and no attachments shows just its label.
		/// </summary>
		private static string CreateSavedResponseDetails(string userName, Response response, AuditTrailDetailsContext context)
		{
			List<string> detailLines = new List<string>();
			string format = Resources.History_SavedResponse;
			detailLines.Add(string.Format(format, userName));
			foreach (ItemResponse itemResponse in response.ItemResponses)
			{
				string itemName = (context.ItemNames.ContainsKey(itemResponse.PackageItemId) ? context.ItemNames[itemResponse.PackageItemId] : itemResponse.PackageItemId.ToString());
				string responseTypeLabel = GetResponseTypeLabel(itemResponse.ResponseType.Type, allowPending: true);
				List<string> details = new List<string>();
				details.Add(responseTypeLabel);
				if (!string.IsNullOrWhiteSpace(itemResponse.Comment))
				{
					details.Add(itemResponse.Comment);
				}
				if (itemResponse.Attachments.Any())
				{
					IEnumerable<string> attachmentNames = from a in itemResponse.Attachments
						select a.Name;
					details.Add(string.Format(Resources.History_ResponseAttachments, string.Join(", ", attachmentNames)));
				}
				detailLines.Add(string.Format("{0}: {1}", itemName, string.Join("; ", details.ToArray())));
			}
			return string.Join(Environment.NewLine, detailLines.ToArray());
		}

		/// <summary>
		/// Picks one of four headings from two flags: saved versus sent, and preliminary versus
		/// full answer. It then appends the answer text if it is not blank, the iteration when it
		/// is above 0, and the attachment names when the list is non-null and non-empty.
		/// </summary>
		private static string CreateAnswerDetails(AuditOperationType operationType, Answer answer, AuditTrailDetailsContext context)
		{
			List<string> detailLines = new List<string>();
			bool isPreliminary = answer.AnswerType == PackageQuestionAnswerType.PreLimitary;
			bool isSaved = operationType == AuditOperationType.SavedRfiAnswer;
			string response = null;
			if (isSaved)
			{
				response = (isPreliminary ? Resources.History_PreliminaryAnswerSaved : Resources.History_AnswerSaved);
			}
			else
			{
				response = (isPreliminary ? Resources.History_PreliminaryAnswer : Resources.History_Answer);
			}
			detailLines.Add(response);
			if (!string.IsNullOrWhiteSpace(answer.AnswerText))
			{
				detailLines.Add(string.Format("{0}: {1}", Resources.Prop_Answer, answer.AnswerText));
			}
			if (answer.Iteration > 0)
			{
				detailLines.Add(string.Format(Resources.History_AnswerIteration, answer.Iteration));
			}
			if (answer.Attachments != null && answer.Attachments.Any())
			{
				detailLines.Add(string.Format("{0}: {1}", Resources.Prop_Attachments, string.Join(", ", (from a in answer.Attachments
					select a.Name).ToArray())));
			}
			return string.Join(Environment.NewLine, detailLines.ToArray());
		}

		/// <summary>
		/// Any reaction other than Accepted uses the rejected wording, and the preliminary flag
		/// picks between the two phrasings. The message and iteration lines follow the same skip
		/// rules as in CreateAnswerDetails.
		/// </summary>
		private static string CreateAnswerReactionDetails(AnswerReaction answerReaction, AuditTrailDetailsContext context)
		{
			List<string> detailLines = new List<string>();
			bool isAccepted = answerReaction.ReactionType == PackageQuestionAnswerReactionType.Accepted;
			bool isPreliminary = answerReaction.AnswerType == PackageQuestionAnswerType.PreLimitary;
			string response = null;
			if (isAccepted)
			{
				response = (isPreliminary ? Resources.History_PreliminaryAccepted : Resources.History_AnswerAccepted);
			}
			else
			{
				response = (isPreliminary ? Resources.History_PreliminaryRejected : Resources.History_AnswerRejected);
			}
			detailLines.Add(response);
			if (!string.IsNullOrWhiteSpace(answerReaction.ReactionText))
			{
				detailLines.Add(string.Format("{0}: {1}", Resources.Prop_Message, answerReaction.ReactionText));
			}
			if (answerReaction.Iteration > 0)
			{
				detailLines.Add(string.Format(Resources.History_AnswerIteration, answerReaction.Iteration));
			}
			return string.Join(Environment.NewLine, detailLines.ToArray());
		}

		/// <summary>
		/// Describes the forwarded draft by its subject, the recipients added and, when present,
		/// the classification. A null flag on a recipient counts as not requiring a response, so
		/// that recipient is left out of the list.
		/// </summary>
		private static string CreateForwardRFIDetails(ForwardRFI forwardRFI, AuditTrailDetailsContext context)
		{
			List<string> detailLines = new List<string>();
			OutgoingPackageRFIDraft newPackage = forwardRFI.NewPackage;
			detailLines.Add(Resources.History_ForwardedDraft);
			detailLines.Add(string.Format("{0}: {1}", Resources.Prop_Subject, newPackage.Name));
			if (forwardRFI.Recipients != null)
			{
				IEnumerable<OutgoingPackageRecipient> recipients = from r in forwardRFI.Recipients
					where r.IsRespRequired ?? false
					select r;
				if (recipients.Any())
				{
					detailLines.Add(string.Format(Resources.History_RecipientsAdded, GetRecipientNames(recipients)));
				}
			}
			// Only a single forwarded question is described. It also becomes
			// context.LastSavedRFIQuestion, the baseline that later SaveRFIDraft rows compare
			// question edits against. With zero or several questions, the baseline is left as it
			// was.
			if (forwardRFI.Questions != null && 1 == forwardRFI.Questions.Count)
			{
				context.LastSavedRFIQuestion = forwardRFI.Questions.First();
				if (!string.IsNullOrWhiteSpace(context.LastSavedRFIQuestion.Text))
				{
					detailLines.Add(string.Format("{0}: {1}", Resources.Prop_Question, context.LastSavedRFIQuestion.Text));
				}
				if (!string.IsNullOrWhiteSpace(context.LastSavedRFIQuestion.FoundBy) && context.LastSavedRFIQuestion.FoundDate.HasValue)
				{
					detailLines.Add(string.Format(Resources.History_IdentifiedBy_On, context.LastSavedRFIQuestion.FoundBy, context.LastSavedRFIQuestion.FoundDate.Value.ToAuditDetailsString(context, isShortDate: true)));
				}
				string priorityLabel = GetPriorityLabel(context.LastSavedRFIQuestion.Priority);
				if (priorityLabel != null)
				{
					detailLines.Add(string.Format("{0}: {1}", Resources.Prop_Priority, priorityLabel));
				}
			}
			if (!string.IsNullOrWhiteSpace(newPackage.ClassificationLabel))
			{
				detailLines.Add(string.Format("{0}: {1}", Resources.Prop_Classification, newPackage.ClassificationLabel));
			}
			return string.Join(Environment.NewLine, detailLines.ToArray());
		}

		/// <summary>
		/// Handles both removal payloads. A RemoveAdditionalReviewer gets the reviewers wording and
		/// its item names. Anything else is treated as RemoveAnswerAdvisors and gets the responders
		/// wording and the answer iteration, shown only when it is above 0.
		/// </summary>
		private static string CreateAdditionalReviewerDetails(RemovePackageReviewers removeAdditionalReviewer)
		{
			List<string> detailLines = new List<string>();
			RemoveAdditionalReviewer removeAdditionalReviewer2 = removeAdditionalReviewer as RemoveAdditionalReviewer;
			IEnumerable<string> values = from r in removeAdditionalReviewer.Reviewers
				select r.Email;
			detailLines.Add(string.Format((removeAdditionalReviewer2 != null) ? Resources.History_AdditionalReviewersRemoved : Resources.History_AdditionalRespondersRemoved, string.Join(", ", values.ToArray())));
			if (removeAdditionalReviewer2 != null)
			{
				if (removeAdditionalReviewer2.PackageItems != null)
				{
					detailLines.Add(string.Format(Resources.History_AdditionalReviewItems, string.Join(", ", (from i in removeAdditionalReviewer2.PackageItems
						select i.Name).ToArray())));
				}
			}
			else
			{
				int iteration = (removeAdditionalReviewer as RemoveAnswerAdvisors).Answer.Iteration;
				if (iteration > 0)
				{
					detailLines.Add(string.Format(Resources.History_AnswerIteration, iteration));
				}
			}
			return string.Join(Environment.NewLine, detailLines.ToArray());
		}

		/// <summary>
		/// Mirrors the removal builder for additions. AddAdditionalReviewers lists its items, and
		/// any other payload is handled as AddAnswerAdvisor with its answer iteration. Both
		/// variants then add the message if it is not blank and always end with the response due
		/// date in short form.
		/// </summary>
		private static string CreateAdditionalReviewerDetails(AuditTrailDetailsContext context, AddPackageReviewers addAdditionalReviewers)
		{
			List<string> detailLines = new List<string>();
			AddAdditionalReviewers addAdditionalReviewers2 = addAdditionalReviewers as AddAdditionalReviewers;
			IEnumerable<string> values = from r in addAdditionalReviewers.Reviewers
				select r.Email;
			detailLines.Add(string.Format((addAdditionalReviewers2 != null) ? Resources.History_AdditionalReviewersAdded : Resources.History_AdditionalRespondersAdded, string.Join(", ", values.ToArray())));
			if (addAdditionalReviewers2 != null)
			{
				if (addAdditionalReviewers2.PackageItems != null)
				{
					detailLines.Add(string.Format(Resources.History_AdditionalReviewItems, string.Join(", ", (from i in addAdditionalReviewers2.PackageItems
						select i.Name).ToArray())));
				}
			}
			else
			{
				int iteration = (addAdditionalReviewers as AddAnswerAdvisor).Answer.Iteration;
				if (iteration > 0)
				{
					detailLines.Add(string.Format(Resources.History_AnswerIteration, iteration));
				}
			}
			if (!string.IsNullOrWhiteSpace(addAdditionalReviewers.Message))
			{
				detailLines.Add(string.Format("{0}: {1}", Resources.Prop_Message, addAdditionalReviewers.Message));
			}
			detailLines.Add(string.Format("{0}: {1}", Resources.Prop_ResponseDueDate, addAdditionalReviewers.DueDate.ToAuditDetailsString(context, isShortDate: true)));
			return string.Join(Environment.NewLine, detailLines.ToArray());
		}

		/// <summary>
		/// The recaller is parsed from the stored recipient info. The reason line is added only
		/// when the reason is non-empty.
		/// </summary>
		private static string CreateRecallPackageDetails(RecallPackage recallPackage)
		{
			List<string> detailLines = new List<string>();
			detailLines.Add(string.Format(Resources.History_RecalledPackage, ExternalRecipientInfo.GetObject(recallPackage.RecalledByInfo).GetFullName()));
			if (!string.IsNullOrEmpty(recallPackage.RecallReason))
			{
				detailLines.Add(string.Format("{0}: {1}", Resources.Prop_RecallReason, recallPackage.RecallReason));
			}
			return string.Join(Environment.NewLine, detailLines.ToArray());
		}

		private static string CreateRejectPackageDetails(RejectPackage rejectPackage)
		{
			List<string> detailLines = new List<string>();
			detailLines.Add(string.Format(Resources.History_RejectedPackage, rejectPackage.RejectedBy.GetFullName()));
			if (!string.IsNullOrEmpty(rejectPackage.RejectReason))
			{
				detailLines.Add(string.Format("{0}: {1}", Resources.Prop_RejectReason, rejectPackage.RejectReason));
			}
			return string.Join(Environment.NewLine, detailLines.ToArray());
		}

		/// <summary>
		/// Heading shows the RFI name and the issuer's full name and company, taken from the stored
		/// issuer info. The recipient emails line is added only when there is at least one
		/// recipient. Unlike the transmittal variant, no item names are registered here.
		/// </summary>
		private static string CreateReceiveTransmittalDetails(ReceiveRfi package)
		{
			List<string> detailLines = new List<string>();
			ExternalRecipientInfo issuedBy = ExternalRecipientInfo.GetObject(package.Package.IssuedByInfo);
			detailLines.Add(string.Format(Resources.History_ReceivedRfi, package.Package.Name, issuedBy.FullName, issuedBy.Company));
			if (package.Recipients != null && package.Recipients.Count > 0)
			{
				detailLines.Add(string.Format(Resources.History_PackageRecipients, GetRecipientNames(package.Recipients)));
			}
			return string.Join(Environment.NewLine, detailLines.ToArray());
		}

		/// <summary>
		/// Returns object only because the result is used as a string.Format argument. The value is
		/// the recipients' emails joined with ", ".
		/// </summary>
		private static object GetRecipientNames(IEnumerable<ReceiveRfi.Recipient> collection)
		{
			return string.Join(", ", (from r in collection
				select r.Email).ToArray());
		}

		/// <summary>
		/// Besides the heading, purpose and recipient lines, this registers each received item's
		/// name by id. Later rows for this incoming package, such as responses and unlocks, need
		/// these names, so rows must be processed in time order.
		/// </summary>
		private static string CreateReceiveTransmittalDetails(ReceiveTransmittal package, AuditTrailDetailsContext context)
		{
			List<string> detailLines = new List<string>();
			ExternalRecipientInfo issuedBy = ExternalRecipientInfo.GetObject(package.Package.IssuedByInfo);
			detailLines.Add(string.Format(Resources.History_ReceivedTransmittal, package.Package.Name, issuedBy.FullName, issuedBy.Company));
			detailLines.Add(string.Format("{0}: {1}", Resources.Prop_Purpose, package.Package.PurposeName));
			if (package.Recipients != null && package.Recipients.Count > 0)
			{
				detailLines.Add(string.Format(Resources.History_PackageRecipients, GetRecipientNames(package.Recipients)));
			}
			foreach (ReceiveTransmittal.CreatedItem item in package.Items)
			{
				context.ItemNames[item.Id] = item.Name;
			}
			return string.Join(Environment.NewLine, detailLines.ToArray());
		}

		/// <summary>
		/// Same joining as the RFI overload, for transmittal recipients.
		/// </summary>
		private static object GetRecipientNames(ICollection<ReceiveTransmittal.Recipient> collection)
		{
			return string.Join(", ", (from r in collection
				select r.Email).ToArray());
		}

		private static string CreateRecipientAcknowledgedDetails(RecipientAcknowledged recipientAcknowledged)
		{
			return string.Format(Resources.History_RecipientAcknowledged, recipientAcknowledged.RecipientEmail, recipientAcknowledged.RecipientOrgName);
		}

		private static string CreateSubmitFileDetails(SubmitFile submitFile)
		{
			string name = null;
			switch (submitFile.FileType)
			{
			case PackageFileType.CoverLetter:
				name = Resources.FileType_CoverLetter;
				break;
			case PackageFileType.PackageDocuments:
				name = Resources.FileType_PackageDocumentsFile;
				break;
			case PackageFileType.PackageResponses:
				name = Resources.FileType_PackageResponsesFile;
				break;
			default:
				name = submitFile.FileType.ToString();
				break;
			}
			return $"{name} ({submitFile.Name})";
		}

		/// <summary>
		/// Maps the seven known issue statuses to labels. Any other value falls back to the enum's
		/// ToString text.
		/// </summary>
		private static string CreatePackageIssueStatusDetails(PackageIssue packageIssue)
		{
			switch (packageIssue.IssueStatus)
			{
			case IssueStatus.NotIssued:
				return Resources.Status_NotIssued;
			case IssueStatus.BeingIssued:
				return Resources.Status_BeingIssued;
			case IssueStatus.Issued:
				return Resources.Status_Issued;
			case IssueStatus.SentForReview:
				return Resources.Status_SentForReview;
			case IssueStatus.Recalled:
				return Resources.Status_Recalled;
			case IssueStatus.IssuedAndReacted:
				return Resources.Status_IssuedAndReacted;
			case IssueStatus.ReceivedForReview:
				return Resources.Status_ReceivedForReview;
			default:
				return packageIssue.IssueStatus.ToString();
			}
		}

		/// <summary>
		/// RFI recipients are identified by their Uri. The success flag picks between the succeeded
		/// and failed formats, and both receive the same joined list.
		/// </summary>
		private static string CreateSendPackageDetails(bool success, ICollection<SendRFI.Recipient> recipients, AuditTrailDetailsContext context)
		{
			return string.Format(success ? Resources.History_SendSucceded : Resources.History_SendFailed, string.Join(", ", recipients.Select((SendRFI.Recipient r) => r.Uri)));
		}

		/// <summary>
		/// Transmittal recipients are listed by email rather than by Uri, and otherwise the output
		/// matches the RFI overload.
		/// </summary>
		private static string CreateSendPackageDetails(bool success, ICollection<SendTransmittal.Recipient> recipients, AuditTrailDetailsContext context)
		{
			return string.Format(success ? Resources.History_SendSucceded : Resources.History_SendFailed, string.Join(", ", recipients.Select((SendTransmittal.Recipient r) => r.RecipientEmail)));
		}

		/// <summary>
		/// Describes a transmittal draft save. The first save seen, when LastSavedState is null,
		/// gets a full summary of the new draft. Every later save is reported only as differences
		/// from context.LastSavedState. Afterwards the save becomes the new baseline, but only when
		/// it carries a Package. A save without a Package therefore leaves the previous baseline in
		/// place, which also keeps LastSavedState.Package non-null in the diff branch.
		/// </summary>
		private static string CreateSaveDraftDetails(SaveDraft saveDraft, AuditTrailDetailsContext context)
		{
			List<string> detailLines = new List<string>();
			// These hold the purpose template and cover letter names that carry into the next
			// baseline. They start null, so on the first save nothing is carried.
			string oldPurposeTemplateName = null;
			string oldCoverLetterName = null;
			if (null == context.LastSavedState)
			{
				detailLines.Add(Resources.History_NewDraft);
				if (null != saveDraft.Package)
				{
					detailLines.Add(string.Format("{0}: {1}", Resources.Prop_Subject, saveDraft.Package.Name));
					if (!string.IsNullOrEmpty(saveDraft.Package.PackagePurposeTemplateName))
					{
						detailLines.Add(string.Format("{0}: {1}", Resources.Prop_Purpose, saveDraft.Package.PackagePurposeTemplateName));
					}
					if (!string.IsNullOrWhiteSpace(saveDraft.Package.ClassificationLabel))
					{
						detailLines.Add(string.Format("{0}: {1}", Resources.Prop_Classification, saveDraft.Package.ClassificationLabel));
					}
					if (!string.IsNullOrWhiteSpace(saveDraft.Package.Comment))
					{
						detailLines.Add(string.Format("{0}: {1}", Resources.Prop_Comments, saveDraft.Package.Comment));
					}
					if (saveDraft.Package.DxmRowId.HasValue)
					{
						detailLines.Add(string.Format("{0}: {1}", Resources.Prop_DxmFileName, saveDraft.Package.DxMatrixFileName ?? string.Empty));
						detailLines.Add(string.Format("{0}: {1}", Resources.Prop_DxmRow, saveDraft.Package.DxmRowName ?? string.Empty));
					}
				}
				if (saveDraft.RecipientsCreated != null && saveDraft.RecipientsCreated.Count > 0)
				{
					detailLines.Add(string.Format(Resources.History_RecipientsAdded, GetRecipientNames(saveDraft.RecipientsCreated)));
				}
				CreateFilesAddedLines(context, detailLines, saveDraft);
				CreateItemsAddedLines(context, detailLines, saveDraft);
				CreateFoldersAddedLine(context, detailLines, saveDraft.FoldersCreated);
			}
			else
			{
				// Starts from the previous baseline's names. A save that does not set these fields
				// then inherits them when it becomes the new baseline.
				if (null != context.LastSavedState.Package)
				{
					oldPurposeTemplateName = context.LastSavedState.Package.PackagePurposeTemplateName;
					oldCoverLetterName = context.LastSavedState.Package.CoverLetterTemplateFileName;
				}
				if (null != saveDraft.Package)
				{
					CheckPropertyChange(detailLines, Resources.Prop_Subject, saveDraft.Package.Name, context.LastSavedState.Package.Name);
					CheckPropertyChange(detailLines, Resources.Prop_Code, saveDraft.Package.Code, context.LastSavedState.Package.Code);
					CheckPropertyChange(detailLines, Resources.Prop_Comments, saveDraft.Package.Comment, context.LastSavedState.Package.Comment);
					CheckPropertyChange(detailLines, Resources.Prop_Classification, saveDraft.Package.ClassificationLabel, context.LastSavedState.Package.ClassificationLabel);
					// Matrix details are reported only when the row id changed. A changed matrix
					// is shown as an old-to-new change, and an unchanged matrix repeats only the
					// file name. The row name is then always shown as a change.
					if (context.LastSavedState.Package.DxmRowId != saveDraft.Package.DxmRowId)
					{
						if (context.LastSavedState.Package.DxMatrixId != saveDraft.Package.DxMatrixId)
						{
							detailLines.Add(string.Format(Resources.History_PropertyChange, Resources.Prop_DxmFileName, saveDraft.Package.DxMatrixFileName ?? string.Empty, context.LastSavedState.Package.DxMatrixFileName ?? string.Empty));
						}
						else
						{
							detailLines.Add(string.Format("{0}: {1}", Resources.Prop_DxmFileName, saveDraft.Package.DxMatrixFileName ?? string.Empty));
						}
						detailLines.Add(string.Format(Resources.History_PropertyChange, Resources.Prop_DxmRow, saveDraft.Package.DxmRowName ?? string.Empty, context.LastSavedState.Package.DxmRowName ?? string.Empty));
					}
					// The purpose name is compared only when this save sets a template guid.
					// Otherwise the field is treated as unchanged, and the older name is carried
					// forward below.
					if (saveDraft.Package.PackagePurposeTemplateGuid.HasValue)
					{
						oldPurposeTemplateName = saveDraft.Package.PackagePurposeTemplateName;
						CheckPropertyChange(detailLines, Resources.Prop_Purpose, saveDraft.Package.PackagePurposeTemplateName, context.LastSavedState.Package.PackagePurposeTemplateName);
					}
					// The cover letter is handled the same way, but the test is a non-empty file
					// name rather than a guid.
					if (!string.IsNullOrEmpty(saveDraft.Package.CoverLetterTemplateFileName))
					{
						oldCoverLetterName = saveDraft.Package.CoverLetterTemplateFileName;
						CheckPropertyChange(detailLines, Resources.Prop_CoverLetter, saveDraft.Package.CoverLetterTemplateFileName, context.LastSavedState.Package.CoverLetterTemplateFileName);
					}
					CheckIssueDateChange(context, detailLines, saveDraft.Package, context.LastSavedState.Package);
					CheckAcknowledgeDueChange(context, detailLines, saveDraft.Package, context.LastSavedState.Package);
					CheckResponseDueChange(context, detailLines, saveDraft.Package, context.LastSavedState.Package);
				}
				if (saveDraft.RecipientsCreated != null && saveDraft.RecipientsCreated.Count > 0)
				{
					detailLines.Add(string.Format(Resources.History_RecipientsAdded, GetRecipientNames(saveDraft.RecipientsCreated)));
				}
				if (saveDraft.RecipientsUpdated != null && saveDraft.RecipientsUpdated.Count > 0)
				{
					// Updated recipients are resolved by id through the names registered by
					// earlier saves. Ids that were never registered are summarized as an unknown
					// count.
					detailLines.Add(string.Format(Resources.History_RecipientsUpdated, GetRecipientNames(saveDraft.RecipientsUpdated.Select((OutgoingPackageRecipient r) => r.Id), context)));
				}
				if (saveDraft.RecipientsDeleted != null && saveDraft.RecipientsDeleted.Count > 0)
				{
					detailLines.Add(string.Format(Resources.History_RecipientsRemoved, GetRecipientNames(saveDraft.RecipientsDeleted, context)));
				}
				// Files must be registered before items are processed, because an item without a
				// name takes its file's name from context.FileNames.
				CreateFilesAddedLines(context, detailLines, saveDraft);
				// The ids returned here let the modification pass skip items that were created in
				// this same save. For those items the created line already shows their attributes.
				HashSet<Guid> itemsJustAdded = CreateItemsAddedLines(context, detailLines, saveDraft);
				CreateItemsModifiedLines(context, detailLines, saveDraft, itemsJustAdded);
				if (saveDraft.ItemsDeleted != null && saveDraft.ItemsDeleted.Count > 0)
				{
					detailLines.Add(string.Format(Resources.History_ItemsDeleted, string.Format(Resources.History_0_Files, saveDraft.ItemsDeleted.Count)));
				}
				if (saveDraft.ItemsMoved != null && saveDraft.ItemsMoved.Count > 0)
				{
					detailLines.Add(string.Format(Resources.History_ItemsMoved, string.Format(Resources.History_0_Files, saveDraft.ItemsMoved.Count)));
				}
				CreateFoldersAddedLine(context, detailLines, saveDraft.FoldersCreated);
				if (saveDraft.FoldersDeleted != null && saveDraft.FoldersDeleted.Count > 0)
				{
					detailLines.Add(string.Format(Resources.History_FoldersDeleted, GetFolderPaths(context, saveDraft.FoldersDeleted)));
				}
				// Old paths are captured for every renamed folder before any new name is applied.
				// If a renamed folder is also an ancestor of another renamed folder, computing the
				// old paths after the update would mix new and old names.
				if (saveDraft.FoldersRenamed != null && saveDraft.FoldersRenamed.Count > 0)
				{
					Dictionary<Guid, string> oldNames = new Dictionary<Guid, string>();
					foreach (SaveDraft.RenamedFolder item in saveDraft.FoldersRenamed)
					{
						oldNames[item.Id] = CreateFolderPath(context, item.Id);
					}
					foreach (SaveDraft.RenamedFolder item2 in saveDraft.FoldersRenamed)
					{
						context.FolderNames[item2.Id] = item2.Name;
						CheckPropertyChange(detailLines, Resources.History_FolderRenamed, CreateFolderPath(context, item2.Id), oldNames[item2.Id]);
					}
				}
			}
			// The new baseline is this save object itself, and the carried names are written into
			// its Package, so the incoming payload object is modified. For example, a save with no
			// template guid still records the previous purpose name for the next comparison.
			if (null != saveDraft.Package)
			{
				context.LastSavedState = saveDraft;
				if (oldPurposeTemplateName != null)
				{
					context.LastSavedState.Package.PackagePurposeTemplateName = oldPurposeTemplateName;
				}
				if (oldCoverLetterName != null)
				{
					context.LastSavedState.Package.CoverLetterTemplateFileName = oldCoverLetterName;
				}
			}
			// Registered after the lines are built. Later saves that update or delete these
			// recipients by id can then show their emails.
			if (saveDraft.RecipientsCreated != null)
			{
				foreach (OutgoingPackageRecipient item3 in saveDraft.RecipientsCreated)
				{
					context.RecipientNames[item3.Id] = item3.Email;
				}
			}
			return string.Join(Environment.NewLine, detailLines.ToArray());
		}

		/// <summary>
		/// Returns null when no items were created, and callers handle that null. For each created
		/// item it registers the name, the attribute values keyed by attribute id, and an
		/// attribute-to-item mapping. It writes a line only for the first five items. For example,
		/// eight created items give five item lines followed by one "..." line, while the remaining
		/// two are registered but not listed.
		/// </summary>
		private static HashSet<Guid> CreateItemsAddedLines(AuditTrailDetailsContext context, List<string> detailLines, SaveDraft saveDraft)
		{
			if (saveDraft.ItemsCreated == null || saveDraft.ItemsCreated.Count == 0)
			{
				return null;
			}
			int index = 0;
			HashSet<Guid> justAdded = new HashSet<Guid>();
			foreach (SaveDraft.CreatedItem item in saveDraft.ItemsCreated)
			{
				Guid id = item.Id;
				// A null Attributes collection is treated as empty, so items created without
				// attributes get an empty value map and an empty values string.
				List<SaveDraft.Attribute> attributes = (saveDraft.Attributes ?? new SaveDraft.Attribute[0]).Where((SaveDraft.Attribute a) => a.ItemId == id).ToList();
				justAdded.Add(id);
				string itemName = item.Name;
				if (string.IsNullOrEmpty(itemName))
				{
					// Name fallback order: the item's own name, then the name registered for its
					// file, then the item id as text.
					itemName = ((!context.FileNames.ContainsKey(item.FileId)) ? id.ToString() : context.FileNames[item.FileId]);
				}
				context.ItemNames[id] = itemName;
				// Values pass through PrepareAttributeValue, so recognized timestamps are stored
				// already formatted. ToDictionary throws if the same attribute id appears twice
				// for one item.
				context.ItemAttributes[id] = attributes.ToDictionary((SaveDraft.Attribute a) => a.Id, (SaveDraft.Attribute a) => PrepareAttributeValue(context, a.Val));
				foreach (SaveDraft.Attribute attr in attributes)
				{
					context.ItemIdByAttributeId[attr.Id] = id;
				}
				string newValues = string.Join("; ", context.ItemAttributes[id].Values.ToArray());
				if (++index <= 5)
				{
					detailLines.Add(string.Format(Resources.History_ItemCreated, context.ItemNames[item.Id], newValues));
				}
				else if (index == 6)
				{
					detailLines.Add("...");
				}
			}
			return justAdded;
		}

		/// <summary>
		/// Adds no detail lines. It only records file names by id so that created items can fall
		/// back to them. Files with an empty name are not registered.
		/// </summary>
		private static void CreateFilesAddedLines(AuditTrailDetailsContext context, List<string> detailLines, SaveDraft saveDraft)
		{
			if (saveDraft.FilesCreated == null || saveDraft.FilesCreated.Count == 0)
			{
				return;
			}
			foreach (CreatedFile item in saveDraft.FilesCreated)
			{
				if (!string.IsNullOrEmpty(item.Name))
				{
					context.FileNames[item.Id] = item.Name;
				}
			}
		}

		/// <summary>
		/// Reports attribute changes on existing items as one old-to-new line per item. It first
		/// collects the affected items, then snapshots their joined values, then applies the
		/// updates and deletions, and finally compares the joined strings. The snapshot has to be
		/// taken before the updates, or old and new would always match.
		/// </summary>
		private static void CreateItemsModifiedLines(AuditTrailDetailsContext context, List<string> detailLines, SaveDraft saveDraft, HashSet<Guid> itemsJustAdded)
		{
			if ((saveDraft.Attributes == null || saveDraft.Attributes.Count == 0) && (saveDraft.AttributesDeleted == null || saveDraft.AttributesDeleted.Count == 0))
			{
				return;
			}
			List<Guid> affectedItemIds = new List<Guid>();
			if (saveDraft.Attributes != null)
			{
				// An attribute that carries an item id (re)binds that attribute to the item. An
				// attribute with an empty item id is resolved through an earlier binding, and one
				// with no known binding is ignored.
				foreach (SaveDraft.Attribute attribute in saveDraft.Attributes)
				{
					if (Guid.Empty != attribute.ItemId)
					{
						context.ItemIdByAttributeId[attribute.Id] = attribute.ItemId;
						affectedItemIds.Add(attribute.ItemId);
					}
					else if (context.ItemIdByAttributeId.ContainsKey(attribute.Id))
					{
						affectedItemIds.Add(context.ItemIdByAttributeId[attribute.Id]);
					}
				}
			}
			if (saveDraft.AttributesDeleted != null)
			{
				affectedItemIds.AddRange(from id in saveDraft.AttributesDeleted
					where context.ItemIdByAttributeId.ContainsKey(id)
					select context.ItemIdByAttributeId[id]);
			}
			List<Guid> changedItems = affectedItemIds.Distinct().ToList();
			Dictionary<Guid, string> oldValues = new Dictionary<Guid, string>();
			foreach (Guid item in changedItems)
			{
				oldValues[item] = string.Join("; ", context.ItemAttributes[item].Values.ToArray());
			}
			foreach (SaveDraft.Attribute attribute2 in saveDraft.Attributes ?? new SaveDraft.Attribute[0])
			{
				if (context.ItemIdByAttributeId.ContainsKey(attribute2.Id))
				{
					Guid itemId = context.ItemIdByAttributeId[attribute2.Id];
					string val = PrepareAttributeValue(context, attribute2.Val);
					context.ItemAttributes[itemId][attribute2.Id] = val;
				}
			}
			// A deleted attribute keeps its key with an empty value rather than being removed, so
			// the joined string keeps an empty slot for it.
			foreach (Guid id in saveDraft.AttributesDeleted ?? new Guid[0])
			{
				if (context.ItemIdByAttributeId.ContainsKey(id))
				{
					Guid itemId = context.ItemIdByAttributeId[id];
					context.ItemAttributes[itemId][id] = "";
				}
			}
			// Items created in this save are skipped and not counted. The counter is checked after
			// each comparison, so up to six items are compared before "..." is appended. For
			// example, with seven changed items, six are compared and then "..." ends the list.
			// With exactly six, the "..." still follows the sixth.
			int index = 0;
			foreach (Guid itemId in changedItems)
			{
				if (itemsJustAdded != null && itemsJustAdded.Contains(itemId))
				{
					continue;
				}
				string propertyName = string.Format(Resources.Item_Changed, context.ItemNames[itemId]);
				string newValue = string.Join("; ", context.ItemAttributes[itemId].Values.ToArray());
				CheckPropertyChange(detailLines, propertyName, newValue, oldValues[itemId]);
				if (index++ >= 5)
				{
					detailLines.Add("...");
					break;
				}
			}
		}

		/// <summary>
		/// Recognizes ISO-style timestamps with either three or seven fractional-second digits and
		/// a K zone part, and reformats them for display with the full date and time. Any other
		/// text is returned unchanged. With AssumeUniversal, a value without a zone is read as UTC.
		/// Without AdjustToUniversal, .NET returns the parsed time converted to local time.
		/// </summary>
		private static string PrepareAttributeValue(AuditTrailDetailsContext context, string val)
		{
			DateTime result;
			if (DateTime.TryParseExact(val, new string[2] { "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffK", "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffffK" }, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, out result))
			{
				val = result.ToAuditDetailsString(context, isShortDate: false);
			}
			return val;
		}

		/// <summary>
		/// Registers each named folder and its parent, then lists the full paths of the new folders
		/// on one line. Folders with an empty name are neither registered nor listed, and no line
		/// is written when none remain.
		/// </summary>
		private static void CreateFoldersAddedLine(AuditTrailDetailsContext context, List<string> detailLines, ICollection<SaveDraft.CreatedFolder> foldersAdded)
		{
			if (foldersAdded == null || !foldersAdded.Any())
			{
				return;
			}
			List<string> folderPaths = new List<string>();
			foreach (SaveDraft.CreatedFolder item in foldersAdded)
			{
				if (!string.IsNullOrEmpty(item.Name))
				{
					context.FolderNames[item.Id] = item.Name;
					if (item.ParentId.HasValue)
					{
						context.FolderParents[item.Id] = item.ParentId.Value;
					}
					folderPaths.Add(CreateFolderPath(context, item.Id));
				}
			}
			if (folderPaths.Any())
			{
				detailLines.Add(string.Format(Resources.History_FoldersCreated, string.Join(", ", folderPaths.ToArray())));
			}
		}

		/// <summary>
		/// Resolves each deleted folder id to its full path, using the names the context knows
		/// before any removal.
		/// </summary>
		private static string GetFolderPaths(AuditTrailDetailsContext context, ICollection<Guid> folderIds)
		{
			return string.Join(", ", folderIds.Select((Guid id) => CreateFolderPath(context, id)));
		}

		/// <summary>
		/// Walks from the folder up through context.FolderParents, adding each known name to the
		/// front. For example, C under B under A gives "A/B/C". The walk stops at an empty id, at a
		/// folder with no registered name, or at a folder with no registered parent. An unknown id
		/// gives an empty string.
		/// </summary>
		private static string CreateFolderPath(AuditTrailDetailsContext context, Guid folderGuid)
		{
			LinkedList<string> linkedList = new LinkedList<string>();
			while (Guid.Empty != folderGuid && context.FolderNames.ContainsKey(folderGuid))
			{
				linkedList.AddFirst(context.FolderNames[folderGuid]);
				folderGuid = (context.FolderParents.ContainsKey(folderGuid) ? context.FolderParents[folderGuid] : Guid.Empty);
			}
			return string.Join("/", linkedList.ToArray());
		}

		/// <summary>
		/// RFI counterpart of the draft-save diff, using context.LastSavedRFIState as the baseline.
		/// The first save lists recipients, attachments, subject, the single question and
		/// classification. Later saves compare package fields, due dates, recipients, attachments
		/// and the single updated question. As with transmittal drafts, a save without a Package
		/// does not replace the baseline.
		/// </summary>
		private static string CreateSaveDraftDetails(SaveRFIDraft saveDraft, AuditTrailDetailsContext context)
		{
			List<string> detailLines = new List<string>();
			if (null == context.LastSavedRFIState)
			{
				detailLines.Add(Resources.History_NewDraft);
				if (saveDraft.RecipientsCreated != null && saveDraft.RecipientsCreated.Count > 0)
				{
					detailLines.Add(string.Format(Resources.History_RecipientsAdded, GetRecipientNames(saveDraft.RecipientsCreated)));
				}
				if (saveDraft.AttachementsCreated != null && saveDraft.AttachementsCreated.Count > 0)
				{
					detailLines.Add(string.Format(Resources.History_AttachmentsCreated, string.Join(", ", saveDraft.AttachementsCreated.Select((SaveRFIDraft.Attachement a) => a.Name))));
				}
				if (null != saveDraft.Package && !string.IsNullOrWhiteSpace(saveDraft.Package.Name))
				{
					detailLines.Add(string.Format("{0}: {1}", Resources.Prop_Subject, saveDraft.Package.Name));
				}
				// Only a save that creates exactly one question sets the question baseline and
				// describes it.
				if (saveDraft.QuestionsCreated != null && 1 == saveDraft.QuestionsCreated.Count)
				{
					context.LastSavedRFIQuestion = saveDraft.QuestionsCreated.First();
					if (!string.IsNullOrWhiteSpace(context.LastSavedRFIQuestion.Text))
					{
						detailLines.Add(string.Format("{0}: {1}", Resources.Prop_Question, context.LastSavedRFIQuestion.Text));
					}
					if (!string.IsNullOrWhiteSpace(context.LastSavedRFIQuestion.FoundBy) && context.LastSavedRFIQuestion.FoundDate.HasValue)
					{
						detailLines.Add(string.Format(Resources.History_IdentifiedBy_On, context.LastSavedRFIQuestion.FoundBy, context.LastSavedRFIQuestion.FoundDate.Value.ToAuditDetailsString(context, isShortDate: true)));
					}
					string priorityLabel = GetPriorityLabel(context.LastSavedRFIQuestion.Priority);
					if (priorityLabel != null)
					{
						detailLines.Add(string.Format("{0}: {1}", Resources.Prop_Priority, priorityLabel));
					}
				}
				if (null != saveDraft.Package && !string.IsNullOrWhiteSpace(saveDraft.Package.ClassificationLabel))
				{
					detailLines.Add(string.Format("{0}: {1}", Resources.Prop_Classification, saveDraft.Package.ClassificationLabel));
				}
			}
			else
			{
				if (null != saveDraft.Package)
				{
					CheckPropertyChange(detailLines, Resources.Prop_Subject, saveDraft.Package.Name, context.LastSavedRFIState.Package.Name);
					CheckPropertyChange(detailLines, Resources.Prop_Code, saveDraft.Package.Code, context.LastSavedRFIState.Package.Code);
					CheckPropertyChange(detailLines, Resources.Prop_Comments, saveDraft.Package.Comment, context.LastSavedRFIState.Package.Comment);
					CheckPropertyChange(detailLines, Resources.Prop_Classification, saveDraft.Package.ClassificationLabel, context.LastSavedRFIState.Package.ClassificationLabel);
					CheckAcknowledgeDueChange(context, detailLines, saveDraft.Package, context.LastSavedRFIState.Package);
					CheckResponseDueChange(context, detailLines, saveDraft.Package, context.LastSavedRFIState.Package);
				}
				if (saveDraft.RecipientsCreated != null && saveDraft.RecipientsCreated.Count > 0)
				{
					detailLines.Add(string.Format(Resources.History_RecipientsAdded, GetRecipientNames(saveDraft.RecipientsCreated)));
				}
				if (saveDraft.RecipientsUpdated != null && saveDraft.RecipientsUpdated.Count > 0)
				{
					detailLines.Add(string.Format(Resources.History_RecipientsUpdated, GetRecipientNames(saveDraft.RecipientsUpdated.Select((OutgoingPackageRecipient r) => r.Id), context)));
				}
				if (saveDraft.RecipientsDeleted != null && saveDraft.RecipientsDeleted.Count > 0)
				{
					detailLines.Add(string.Format(Resources.History_RecipientsRemoved, GetRecipientNames(saveDraft.RecipientsDeleted, context)));
				}
				if (saveDraft.AttachementsCreated != null && saveDraft.AttachementsCreated.Count > 0)
				{
					detailLines.Add(string.Format(Resources.History_AttachmentsCreated, string.Join(", ", saveDraft.AttachementsCreated.Select((SaveRFIDraft.Attachement a) => a.Name))));
				}
				if (saveDraft.AttachementsDeleted != null && saveDraft.AttachementsDeleted.Count > 0)
				{
					detailLines.Add(string.Format(Resources.History_AttachmentsDeleted, string.Format(Resources.History_0_Files, saveDraft.AttachementsDeleted.Count)));
				}
				// Question edits are compared only when exactly one question was updated and a
				// baseline question exists. The updated question then becomes the baseline, so
				// each later edit is compared with the last one seen. Dates are compared as
				// formatted short-date strings, and a missing date compares as "".
				if (saveDraft.QuestionsUpdated != null && saveDraft.QuestionsUpdated.Count == 1 && null != context.LastSavedRFIQuestion)
				{
					SaveRFIDraft.Question question = saveDraft.QuestionsUpdated.First();
					CheckPropertyChange(detailLines, Resources.Prop_Question, question.Text, context.LastSavedRFIQuestion.Text);
					CheckPropertyChange(detailLines, Resources.Prop_Issue_Found_By, question.FoundBy, context.LastSavedRFIQuestion.FoundBy);
					string foundDateString = ((!context.LastSavedRFIQuestion.FoundDate.HasValue) ? "" : context.LastSavedRFIQuestion.FoundDate.Value.ToAuditDetailsString(context, isShortDate: true));
					string foundDateString2 = ((!question.FoundDate.HasValue) ? "" : question.FoundDate.Value.ToAuditDetailsString(context, isShortDate: true));
					CheckPropertyChange(detailLines, Resources.Prop_Date_Found, foundDateString2, foundDateString);
					CheckPropertyChange(detailLines, Resources.Prop_Priority, GetPriorityLabel(question.Priority), GetPriorityLabel(context.LastSavedRFIQuestion.Priority));
					context.LastSavedRFIQuestion = question;
				}
			}
			if (null != saveDraft.Package)
			{
				context.LastSavedRFIState = saveDraft;
			}
			if (saveDraft.RecipientsCreated != null)
			{
				foreach (OutgoingPackageRecipient item in saveDraft.RecipientsCreated)
				{
					context.RecipientNames[item.Id] = item.Email;
				}
			}
			return string.Join(Environment.NewLine, detailLines.ToArray());
		}

		/// <summary>
		/// Returns null for any priority other than the three named levels. Callers use the null to
		/// omit the priority line, while CheckPropertyChange treats a change to or from null as a
		/// difference.
		/// </summary>
		private static string GetPriorityLabel(PackageQuestionPriority packageQuestionPriority)
		{
			switch (packageQuestionPriority)
			{
			case PackageQuestionPriority.High:
				return Resources.Priority_High;
			case PackageQuestionPriority.Medium:
				return Resources.Priority_Medium;
			case PackageQuestionPriority.Low:
				return Resources.Priority_Low;
			default:
				return null;
			}
		}

		/// <summary>
		/// The due-date line is written when any of the three fields differs. The actual text
		/// comparison is left to CheckPropertyChange, so a difference in a field that the active
		/// type does not display adds no line. The reminder test is the expanded nullable
		/// inequality: null and 0 count as different. A null count is formatted as empty text.
		/// </summary>
		private static void CheckAcknowledgeDueChange(AuditTrailDetailsContext context, List<string> detailLines, OutgoingPackageDraft newValues, OutgoingPackageDraft oldValues)
		{
			if (newValues.AcknowledgeDueActiveType != oldValues.AcknowledgeDueActiveType || newValues.AcknowledgeDueDate != oldValues.AcknowledgeDueDate || newValues.AcknowledgeDueDaysAfterIssue != oldValues.AcknowledgeDueDaysAfterIssue)
			{
				CheckPropertyChange(detailLines, Resources.Label_Ack_Due_Date, CreateDateValue(context, Resources.Label_0_Days_After_Issue, newValues.AcknowledgeDueActiveType, newValues.AcknowledgeDueDate, newValues.AcknowledgeDueDaysAfterIssue), CreateDateValue(context, Resources.Label_0_Days_After_Issue, oldValues.AcknowledgeDueActiveType, oldValues.AcknowledgeDueDate, oldValues.AcknowledgeDueDaysAfterIssue));
			}
			int? acknowledgeDueReminderDaysCount = newValues.AcknowledgeDueReminderDaysCount;
			int? acknowledgeDueReminderDaysCount2 = oldValues.AcknowledgeDueReminderDaysCount;
			if ((acknowledgeDueReminderDaysCount.GetValueOrDefault() != acknowledgeDueReminderDaysCount2.GetValueOrDefault()) | (acknowledgeDueReminderDaysCount.HasValue != acknowledgeDueReminderDaysCount2.HasValue))
			{
				CheckPropertyChange(detailLines, Resources.Label_Ack_Reminder, string.Format(Resources.Label_0_Days_Before_Due, newValues.AcknowledgeDueReminderDaysCount), string.Format(Resources.Label_0_Days_Before_Due, oldValues.AcknowledgeDueReminderDaysCount));
			}
		}

		/// <summary>
		/// The issue date is always treated as absolute. For that reason the days-after-issue
		/// format passed here is empty, and CreateDateValue never uses it.
		/// </summary>
		private static void CheckIssueDateChange(AuditTrailDetailsContext context, List<string> detailLines, OutgoingPackageDraft newValues, OutgoingPackageDraft oldValues)
		{
			if (newValues.IssueDueDate != oldValues.IssueDueDate)
			{
				CheckPropertyChange(detailLines, Resources.Label_Issue_Date, CreateDateValue(context, "", ActiveDueDateType.Absolute, newValues.IssueDueDate, null), CreateDateValue(context, "", ActiveDueDateType.Absolute, oldValues.IssueDueDate, null));
			}
			int? issueDueReminderDaysCount = newValues.IssueDueReminderDaysCount;
			int? issueDueReminderDaysCount2 = oldValues.IssueDueReminderDaysCount;
			if ((issueDueReminderDaysCount.GetValueOrDefault() != issueDueReminderDaysCount2.GetValueOrDefault()) | (issueDueReminderDaysCount.HasValue != issueDueReminderDaysCount2.HasValue))
			{
				CheckPropertyChange(detailLines, Resources.Label_Issue_Reminder, string.Format(Resources.Label_0_Days_Before_Due, newValues.IssueDueReminderDaysCount), string.Format(Resources.Label_0_Days_Before_Due, oldValues.IssueDueReminderDaysCount));
			}
		}

		/// <summary>
		/// Same structure as the acknowledgement check, applied to the response due fields.
		/// </summary>
		private static void CheckResponseDueChange(AuditTrailDetailsContext context, List<string> detailLines, OutgoingPackageDraft newValues, OutgoingPackageDraft oldValues)
		{
			if (newValues.ResponseDueActiveType != oldValues.ResponseDueActiveType || newValues.ResponseDueDate != oldValues.ResponseDueDate || newValues.ResponseDueDaysAfterIssue != oldValues.ResponseDueDaysAfterIssue)
			{
				CheckPropertyChange(detailLines, Resources.Label_Response_Due_Date, CreateDateValue(context, Resources.Label_0_Days_After_Issue, newValues.ResponseDueActiveType, newValues.ResponseDueDate, newValues.ResponseDueDaysAfterIssue), CreateDateValue(context, Resources.Label_0_Days_After_Issue, oldValues.ResponseDueActiveType, oldValues.ResponseDueDate, oldValues.ResponseDueDaysAfterIssue));
			}
			int? responseDueReminderDaysCount = newValues.ResponseDueReminderDaysCount;
			int? responseDueReminderDaysCount2 = oldValues.ResponseDueReminderDaysCount;
			if ((responseDueReminderDaysCount.GetValueOrDefault() != responseDueReminderDaysCount2.GetValueOrDefault()) | (responseDueReminderDaysCount.HasValue != responseDueReminderDaysCount2.HasValue))
			{
				CheckPropertyChange(detailLines, Resources.Label_Response_Reminder, string.Format(Resources.Label_0_Days_Before_Due, newValues.ResponseDueReminderDaysCount), string.Format(Resources.Label_0_Days_Before_Due, oldValues.ResponseDueReminderDaysCount));
			}
		}

		/// <summary>
		/// Returns "?" when the type is missing, or when the value the type needs is missing: a
		/// date for Absolute, a day count otherwise. An absolute type yields the full formatted
		/// date. Any other type formats daysBeforeText with the day count. For example, a relative
		/// type with 5 days produces that format filled with 5.
		/// </summary>
		private static string CreateDateValue(AuditTrailDetailsContext context, string daysBeforeText, ActiveDueDateType? dueDateType, DateTime? dueDate, int? daysAfterIssue)
		{
			if (!dueDateType.HasValue)
			{
				return "?";
			}
			bool isAbsoluteType = dueDateType.Value == ActiveDueDateType.Absolute;
			if ((isAbsoluteType && !dueDate.HasValue) || (!isAbsoluteType && !daysAfterIssue.HasValue))
			{
				return "?";
			}
			if (isAbsoluteType)
			{
				return dueDate.Value.ToAuditDetailsString(context, isShortDate: false);
			}
			return string.Format(daysBeforeText, daysAfterIssue.Value);
		}

		/// <summary>
		/// Adds an old-to-new line only when the two strings differ by ordinal comparison. Null and
		/// empty therefore count as different. The resource format receives the name, then the new
		/// value, then the old value.
		/// </summary>
		private static void CheckPropertyChange(List<string> detailLines, string propertyName, string newValue, string oldValue)
		{
			if (newValue != oldValue)
			{
				detailLines.Add(string.Format(Resources.History_PropertyChange, propertyName, newValue, oldValue));
			}
		}

		/// <summary>
		/// Known ids are shown by their registered email. All unknown ids collapse into one
		/// trailing entry carrying their count. For example, three ids with two known give two
		/// emails followed by the unknown-recipients text formatted with 1.
		/// </summary>
		private static object GetRecipientNames(IEnumerable<Guid> recipientIds, AuditTrailDetailsContext context)
		{
			List<string> recipientNames = new List<string>();
			int unknownCount = 0;
			foreach (Guid recipientId in recipientIds)
			{
				if (context.RecipientNames.ContainsKey(recipientId))
				{
					recipientNames.Add(context.RecipientNames[recipientId]);
				}
				else
				{
					unknownCount++;
				}
			}
			if (unknownCount > 0)
			{
				recipientNames.Add(string.Format(Resources.History_UnknownRecipients, unknownCount));
			}
			return string.Join(", ", recipientNames.ToArray());
		}

		private static string GetRecipientNames(IEnumerable<OutgoingPackageRecipient> collection)
		{
			return string.Join(", ", (from r in collection
				select r.Email).ToArray());
		}

		/// <summary>
		/// Entry point. It creates one fresh context, sorts rows by Time (OrderBy is stable, so
		/// rows with equal times keep their input order), builds records in that order and drops
		/// null results. ToList runs the stateful projection exactly once, in order. If it were
		/// deferred, each enumeration would rerun CreateAuditTrailRow against the already-mutated
		/// context.
		/// </summary>
		internal static IEnumerable<AuditTrailRecord> CreateModel(IEnumerable<BTSTypes.Operations.PackageAuditRecord> auditTrailRows, bool isExporting)
		{
			AuditTrailDetailsContext context = new AuditTrailDetailsContext();
			context.IsExporting = isExporting;
			return auditTrailRows.OrderBy((BTSTypes.Operations.PackageAuditRecord a) => a.Time).Select((BTSTypes.Operations.PackageAuditRecord a) => CreateAuditTrailRow(a, context)).Where<AuditTrailRecord>((AuditTrailRecord record) => null != @record).ToList<AuditTrailRecord>();
		}
	}
}
