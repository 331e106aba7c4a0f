/*
 * Turns raw audit records into history rows with readable detail text. CreateModel orders the
 * records oldest first and passes each to CreateAuditTrailRow. That method has
 * CreateAuditTrailDetails deserialize the payload and dispatch on its runtime type to a
 * Create…Details builder, then picks a user label and may fold the row into an open issue row or
 * drop it. One AuditTrailDetailsContext per CreateModel call carries state from row to row: last
 * saved drafts, names of items, files, folders and recipients by id, attribute values, and the
 * open issue row. Builders read what earlier rows stored, so the oldest-first pass must come
 * before the final newest-first sort.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BRIRIBEX.Audit;
using BRIRIBEX.Model.Enum;
using BTSTypes.Objects;
using BTSTypes.Operations;
using Newtonsoft.Json;
using ProjectWise.Deliverables.Management.Client.Managed.Properties;
using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;
using Bentley.Bts.Utilities;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    /// <summary>
    /// Holds no fields. All state that must survive from one audit row to the next lives in the
    /// AuditTrailDetailsContext argument, and CreateModel creates a new one on every call, so
    /// separate calls share nothing.
    /// </summary>
    public static class AuditTrailCollector
    {
        /// <summary>
        /// Maps an operation kind to its localized display name through a fixed switch. Kinds
        /// without a case fall back to the enum member's own name, so a newly added enum value
        /// still yields a visible, if untranslated, label.
        /// </summary>
        internal static string GetOperationName(AuditOperationType auditOperationType)
        {
            switch (auditOperationType)
            {
                case AuditOperationType.SaveDraft: return Resources.Operation_SaveDraft;
                case AuditOperationType.CreateDraft: return Resources.Operation_CreateDraft;
                case AuditOperationType.SaveRfiDraft: return Resources.Operation_SaveRfiDraft;
                case AuditOperationType.CreateRfiDraft: return Resources.Operation_CreateRfiDraft;
                case AuditOperationType.DeleteDraft: return Resources.Operation_DeleteDraft;
                case AuditOperationType.SendForReview: return Resources.Operation_SendForReview;
                case AuditOperationType.RejectReview: return Resources.Operation_RejectReview;
                case AuditOperationType.SubmitCoverLetter: return Resources.Operation_SubmitCoverLetter;
                case AuditOperationType.SubmitCompressedContent: return Resources.Operation_SubmitCompressedContent;
                case AuditOperationType.ChangeIssueStatus: return Resources.Operation_ChangeIssueStatus;
                case AuditOperationType.StartIssue: return Resources.Operation_StartIssue;
                case AuditOperationType.CancellingIssue: return Resources.Operation_CancellingIssue;
                case AuditOperationType.CanceledIssue: return Resources.Operation_CanceledIssue;
                case AuditOperationType.CancelIssueFailed: return Resources.Operation_CancelIssueFailed;
                case AuditOperationType.DraftToIssuedPackage: return Resources.Operation_DraftToIssuedPackage;
                // RecipientAcknowledgement has no body and falls through, so it shares the
                // ReceivePackageAcknowledge label.
                case AuditOperationType.RecipientAcknowledgement:
                case AuditOperationType.ReceivePackageAcknowledge: return Resources.Operation_ReceivePackageAcknowledge;
                case AuditOperationType.SendPackage: return Resources.Operation_SendPackage;
                case AuditOperationType.ReceiveIncomingPackage: return Resources.Operation_ReceiveIncomingPackage;
                case AuditOperationType.RejectPackage: return Resources.Operation_RejectPackage;
                case AuditOperationType.RecallPackage: return Resources.Operation_RecallPackage;
                case AuditOperationType.AddAdditionalReviewers: return Resources.Operation_AddAdditionalReviewers;
                case AuditOperationType.AddAnswerAdvisors: return Resources.Operation_AddAnswerAdvisors;
                case AuditOperationType.RemoveAdditionalReviewers: return Resources.Operation_RemoveAdditionalReviewers;
                case AuditOperationType.RemoveAnswerAdvisors: return Resources.Operation_RemoveAnswerAdvisors;
                case AuditOperationType.ForwardRfi: return Resources.Operation_ForwardRfi;
                // This kind takes its label from the Package_Forwarded resource rather than from
                // an Operation_ resource like its neighbours.
                case AuditOperationType.CreateRforForwarding: return Resources.Package_Forwarded;
                case AuditOperationType.AnswerRfiQuestion: return Resources.Operation_AnswerRfiQuestion;
                case AuditOperationType.AdvisoryAnswer: return Resources.Operation_AdvisoryAnswer;
                case AuditOperationType.AcceptRfiAnswer: return Resources.Operation_AcceptRfiAnswer;
                case AuditOperationType.RejectRfiAnswer: return Resources.Operation_RejectRfiAnswer;
                case AuditOperationType.SavedRfiAnswer: return Resources.Operation_SavedRfiAnswer;
                case AuditOperationType.Respond: return Resources.Operation_Respond;
                case AuditOperationType.RespondAsAdditionalReviewer: return Resources.Operation_AdditionalReviewerRespond;
                case AuditOperationType.FinalResponse: return Resources.Operation_FinalResponse;
                case AuditOperationType.SaveResponse: return Resources.Operation_SaveResponse;
                case AuditOperationType.Archive: return Resources.Operation_Archive;
                case AuditOperationType.Unarchive: return Resources.Operation_Unarchive;
                case AuditOperationType.UnlockResponse: return Resources.Operation_UnlockResponse;
                case AuditOperationType.DownloadResponse: return Resources.Operation_DownloadResponse;
                case AuditOperationType.DownloadContents: return Resources.Operation_DownloadContents;
                case AuditOperationType.DownloadRfiQuestionFile: return Resources.Operation_DownloadRFIQuestionFile;
                case AuditOperationType.DownloadRfiAnswerFile: return Resources.Operation_DownloadRFIAnswerFile;
                case AuditOperationType.ImportContents: return Resources.Operation_ImportContents;
                case AuditOperationType.ImportResponses: return Resources.Operation_ImportResponses;
                case AuditOperationType.InviteDeletedBySender: return Resources.Operation_Invite_Deleted;
                case AuditOperationType.InviteRejectedByRecipient: return Resources.Operation_Invite_Rejected;
                case AuditOperationType.NewInviteSentToRecipient: return Resources.Operation_New_Invite_Sent;
                case AuditOperationType.InviteAcceptedByRecipient: return Resources.Operation_Invite_Accepted;
                // Both on-behalf response kinds fall through to the same DelegateResponded text.
                case AuditOperationType.RespondOnBehalfOfUser:
                case AuditOperationType.RespondOnBehalfOfLoggedInUser:
                    return Resources.DelegateResponded;
                case AuditOperationType.PackageDelegatedFromUserToUser:
                    return Resources.Operation_Package_Delegated;
                case AuditOperationType.DraftResponseSentForReview_Approved:
                    return Resources.DraftResponseReviewApproved;
                case AuditOperationType.DraftResponseSentForReview_Rejected:
                    return Resources.DraftResponseReviewRejected;
                case AuditOperationType.DraftResponse_SentForApproval:
                    return Resources.DraftResponseSentForApproval;
                case AuditOperationType.DraftResponse_ReviewCancelled:
                    return Resources.DraftResponseReviewCancelled;
                case AuditOperationType.SendLinkViaMail:
                    return Resources.Operation_SendLinkViaEmail;
            }
            // Fallback for any kind not listed above: the raw enum name.
            return auditOperationType.ToString();
        }

        /// <summary>
        /// Builds one history row, or returns null when the record must not appear as its own row;
        /// CreateModel filters those nulls out. The context is read and changed here, so the result
        /// for a record depends on every record processed before it.
        /// </summary>
        internal static AuditTrailRecord CreateAuditTrailRow(GetAuditResponse.AuditRecord row, AuditTrailDetailsContext context)
        {
            object details;
            // Details are built before any decision to drop the row. The builders record names,
            // attributes and last saved states in the context, so even a suppressed record must
            // run through them, or later rows would diff against stale state. The deserialized
            // payload comes back through the out parameter for the type checks below.
            var detailsStr = CreateAuditTrailDetails(row, context, out details);

            // An issue row is open between a StartIssue record and the record that closes it.
            // While it is open, the issue-step records below are folded into that single row
            // instead of producing rows of their own.
            if (context.CurrentIssueOperation != null)
            {
                switch (row.OperationType)
                {
                    case AuditOperationType.SubmitCoverLetter:
                    case AuditOperationType.SubmitCompressedContent:
                    case AuditOperationType.CanceledIssue:
                    case AuditOperationType.CancelIssueFailed:
                    case AuditOperationType.DraftToIssuedPackage:
                    case AuditOperationType.SendPackage:
                        // Appends the step's text to the open issue row, one line per step. For
                        // example, with Details "" after StartIssue, a cover-letter step sets
                        // Details to its text, and a following content step adds a newline and its
                        // own text. Steps whose text is empty, such as DraftToIssuedPackage, add
                        // nothing.
                        if (!string.IsNullOrEmpty(detailsStr))
                        {
                            if (string.IsNullOrEmpty(context.CurrentIssueOperation.Details))
                            {
                                context.CurrentIssueOperation.Details = detailsStr;
                            }
                            else
                            {
                                context.CurrentIssueOperation.Details += AuditTrailHelpers.Format("{0}{1}", Environment.NewLine, detailsStr);
                            }
                        }
                        break;
                }
                // The first switch only gathers text. This one decides whether the open issue row
                // stays open and whether the current record is dropped.
                switch (row.OperationType)
                {
                    case AuditOperationType.CanceledIssue:
                        // Cancellation replaces any lines gathered so far with the cancelled text,
                        // then closes the group.
                        context.CurrentIssueOperation.Details = Resources.Operation_CanceledIssue;
                        context.CurrentIssueOperation = null;
                        return null;
                    case AuditOperationType.CancelIssueFailed:
                        // A failed cancellation likewise replaces the gathered lines with its own
                        // fixed text and closes the group.
                        context.CurrentIssueOperation.Details = Resources.Operation_CancelIssueFailed;
                        context.CurrentIssueOperation = null;
                        return null;
                    case AuditOperationType.ChangeIssueStatus:
                        // The status change is read from the deserialized payload. If the payload
                        // is not a PackageIssue, neither branch below runs and the group just
                        // closes.
                        var packageIssue = details as PackageIssue;
                        if (packageIssue != null)
                        {
                            // Returning before CurrentIssueOperation is cleared keeps the group
                            // open after a NotIssued status, so later issue steps still fold into
                            // the same row, whose text now reads as cancelled.
                            if (packageIssue.IssueStatus == IssueStatus.NotIssued)
                            {
                                context.CurrentIssueOperation.Details = Resources.Operation_CanceledIssue;
                                return null;
                            }
                            if (packageIssue.IssueStatus == IssueStatus.Issued)
                            {
                                // Only the Issued status renames the open row's action. Any other
                                // status keeps the StartIssue action and closes the group.
                                context.CurrentIssueOperation.Action = Resources.Operation_Issue;
                            }
                        }
                        context.CurrentIssueOperation = null;
                        return null;
                    // These steps live only inside the issue row. CancellingIssue is dropped
                    // without adding text because the first switch does not list it. Outside an
                    // open group, all of these kinds fall through and get rows of their own.
                    case AuditOperationType.SubmitCoverLetter:
                    case AuditOperationType.SubmitCompressedContent:
                    case AuditOperationType.CancellingIssue:
                    case AuditOperationType.DraftToIssuedPackage:
                    case AuditOperationType.SendPackage:
                        return null;
                }
            }

            switch (row.OperationType)
            {
                // Read receipts never produce a row, whether or not an issue group is open.
                case AuditOperationType.ReadByRecipient:
                    return null;
            }

            string user;
            // The user label depends on the account type. Types other than User and System get an
            // empty label.
            switch (row.UserInfo.UserType)
            {
                case UserType.User:
                    {
                        var name = HistoryExtensions.GetFullName(row.UserInfo);
                        // An ordinary user whose full name comes back as the literal "<system>" is
                        // replaced by a name taken from the payload. GetRecipientNameFromDetails
                        // supplies it, falling back to the system label.
                        user = name == "<system>" ? GetRecipientNameFromDetails(row) : name;
                    }
                    break;
                case UserType.System:
                    user = Resources.History_System;
                    break;
                default:
                    user = string.Empty;
                    break;
            }
            // The row takes the details string built at the top, before any grouping adjustments.
            var res = new AuditTrailRecord(user, row.Time, row.OperationType, detailsStr);
            switch (row.OperationType)
            {
                case AuditOperationType.StartIssue:
                    // The new row becomes the open issue row, and its own detail text is cleared
                    // so that only the folded step texts accumulate in it.
                    context.CurrentIssueOperation = res;
                    res.Details = "";
                    break;
                case AuditOperationType.FinalResponse:
                    // Appending "+" makes this key sort after an otherwise equal key. Since
                    // CreateModel sorts keys in descending order, a final response is listed above
                    // records that share its time key.
                    res.TimeSortKey += "+";
                    break;
                case AuditOperationType.AddAnswerAdvisors:
                    var addAnswerAdvisor = details as AddAnswerAdvisor;
                    // Advisors added for a consolidator's answer get a dedicated action label
                    // instead of the default one.
                    if (addAnswerAdvisor != null && addAnswerAdvisor.Answer.IsConsolidatorAnswer)
                    {
                        res.Action = Resources.History_Responders_For_Consolidator;
                    }
                    break;
                case AuditOperationType.AddAdditionalReviewers:
                    var addAdditionalReviewers = details as AddAdditionalReviewers;
                    // All returns true for an empty list, so an empty but non-null PackageItems
                    // also switches the action to the consolidator-reviewers label.
                    if (addAdditionalReviewers != null && addAdditionalReviewers.PackageItems != null && addAdditionalReviewers.PackageItems.All(x => x.IsConsolidatorResponse))
                    {
                        res.Action = Resources.History_Reviewers_For_Consolidator;
                    }
                    break;
                case AuditOperationType.RemoveAdditionalReviewers:
                    break;
            }

            return res;
        }

        /// <summary>
        /// Picks a text builder by testing the payload's runtime type in a fixed order; the first
        /// test that matches wins. The deserialized payload is also handed back through the out
        /// parameter. A payload matching none of the tests, including a null result from the
        /// deserializer, yields an empty string.
        /// </summary>
        internal static string CreateAuditTrailDetails(GetAuditResponse.AuditRecord row, AuditTrailDetailsContext context, out object details)
        {
            // OperationDataType selects the payload type that OperationData is deserialized into,
            // so the tests below see a concrete object.
            details = AuditDataDeserializer.Deserialize(row.OperationDataType, row.OperationData);
            // Draft saves go to builders that compare against the last saved state in the context
            // and then replace that state, so their output depends on earlier saves in the same
            // run.
            if (details is SaveDraft)
            {
                return CreateSaveDraftDetails(details as SaveDraft, context);
            }
            if (details is SaveRFIDraft)
            {
                return CreateSaveDraftDetails(details as SaveRFIDraft, context);
            }
            if (details is PackageForReview)
            {
                // A review payload names the reviewer only for SendForReview. Any other operation
                // carrying this payload, such as a rejection, shows the review comment instead.
                if (row.OperationType == AuditOperationType.SendForReview)
                {
                    return AuditTrailHelpers.Format(Resources.Review_Sent_To, HistoryExtensions.GetFullName((details as PackageForReview).SentForReviewTo));
                }
                else
                {
                    return AuditTrailHelpers.Format(Resources.Review_Comment, (details as PackageForReview).ReviewComment);
                }
            }
            if (details is SendRFI)
            {
                // Both send payloads format identically: a success or failure text followed by the
                // recipients' emails.
                return CreateSendPackageDetails((details as SendRFI).Success, (details as SendRFI).Recipients, context);
            }
            if (details is SendTransmittal)
            {
                return CreateSendPackageDetails((details as SendTransmittal).Success, (details as SendTransmittal).Recipients, context);
            }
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
                var ackOp = details as RecipientAcknowledged;
                // When the acknowledgement was made on behalf of others, those users' emails are
                // listed, comma separated, instead of the acting user's.
                if (ackOp.OnBehalfOf != null && ackOp.OnBehalfOf.Any())
                {
                    var onBehalfUsers = string.Join(", ", ackOp.OnBehalfOf.Select(x => x.Email));
                    return AuditTrailHelpers.Format(Resources.History_AcknowledgedOnBehalf, onBehalfUsers);
                }
                else
                {
                    // The audit row's user data wins, and the payload's own recipient email and
                    // organization are used only where the user data's values are null.
                    var recipient = new { Email = row.UserInfo.Email ?? ackOp.RecipientEmail, OrganizationName = row.UserInfo.Organization.Name ?? ackOp.RecipientOrgName };
                    string result = AuditTrailHelpers.Format(Resources.History_RecipientAcknowledged, recipient.Email);
                    // The organization is appended in parentheses only when it has a value, so the
                    // line ends with the email alone otherwise.
                    if (recipient.OrganizationName.HasValue())
                    {
                        result += " (" + recipient.OrganizationName + ")";
                    }
                    return result;
                }
            }
            if (details is ReceiveTransmittal)
            {
                // Besides its text, this builder stores each transmittal item's name in
                // context.ItemNames. That is how later response and unlock records can show item
                // names instead of raw ids.
                return CreateReceiveTransmittalDetails(details as ReceiveTransmittal, context);
            }
            if (details is ReceiveRfi)
            {
                return CreateReceiveRfiDetails(details as ReceiveRfi, context);
            }
            if (details is DraftToIssuedPackage)
            {
                // An empty result means this step adds nothing when CreateAuditTrailRow folds it
                // into an open issue row.
                return "";
            }
            if (details is RejectPackage)
            {
                return CreateRejectPackageDetails(row.UserInfo, details as RejectPackage);
            }
            if (details is RecallPackage)
            {
                return CreateRecallPackageDetails(details as RecallPackage);
            }
            if (details is AddAdditionalReviewers)
            {
                // Adding reviewers and adding answer advisors share one builder, which tells the
                // two payload kinds apart by type.
                return CreateAdditionalReviewerDetails(context, details as AddAdditionalReviewers);
            }
            if (details is AddAnswerAdvisor)
            {
                return CreateAdditionalReviewerDetails(context, details as AddAnswerAdvisor);
            }
            if (details is RemovePackageReviewers)
            {
                // Removals go to an overload that branches on the concrete removal type.
                return CreateAdditionalReviewerDetails(details as RemovePackageReviewers);
            }
            if (details is ForwardRFI)
            {
                // Forwarding an RFI also sets context.LastSavedRFIQuestion when exactly one
                // question is present, so later RFI draft saves compare against it.
                return CreateForwardRFIDetails(details as ForwardRFI, context);
            }
            if (details is ForwardPackage)
            {
                return CreateForwardPackageDetails(details as ForwardPackage, context);
            }
            // Because the first matching test wins, any of these payload types that derives from
            // Answer must stay above the Answer test, or it would get the plain answer text.
            if (details is AnswerReviewResponse)
            {
                return CreateAnswerReviewDetails(details as AnswerReviewResponse);
            }
            if (details is AnswerReviewRequest)
            {
                return CreateAnswerReviewRequestDetails(details as AnswerReviewRequest);
            }
            if (details is AnswerReaction)
            {
                return CreateAnswerReactionDetails(details as AnswerReaction, context);
            }
            if (details is Answer)
            {
                return CreateAnswerDetails(row.OperationType, details as Answer, context);
            }
            if (details is Response)
            {
                // Saved responses and responses sent on behalf of the logged-in user have their
                // own builders. Every other operation with a Response payload gets the
                // sent-response text.
                switch (row.OperationType)
                {
                    case AuditOperationType.SaveResponse:
                        return CreateSavedResponseDetails(row.UserInfo, details as Response, context);
                    case AuditOperationType.RespondOnBehalfOfLoggedInUser:
                        return CreateSendDelegateResponseDetails(row, details as Response, context);
                }
                return CreateSendResponseDetails(row, details as Response, context);
            }
            if (details is FinalResponse)
            {
                return Resources.History_FinalResponseReceived;
            }
            if (details is ArchivePackage)
            {
                // One payload type covers both directions, and its IsArchived flag chooses between
                // the archive and unarchive texts.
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
            // Both RFI file types are tested before DownloadContent. An answer-file payload is
            // also a DownloadContent (it is passed as one below), so moving the DownloadContent
            // test up would give it an empty string.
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
                // Other downloads have no detail text.
                return "";
            }
            if (details is ImportContent)
            {
                return AuditTrailHelpers.Format(Resources.History_ImportContentsTo, (details as ImportContent).TargetPath);
            }
            if (details is ImportResponses)
            {
                return AuditTrailHelpers.Format(Resources.History_ImportResponsesTo, (details as ImportResponses).TargetPath);
            }
            if (details is InviteDeletedBySender)
            {
                return AuditTrailHelpers.Format(Resources.History_Invite_Deleted, (details as InviteDeletedBySender).RecipientEmail);
            }
            if (details is InviteRejectedByRecipient)
            {
                return Resources.History_Invite_Rejected;
            }
            if (details is NewInviteSentToRecipient)
            {
                return AuditTrailHelpers.Format(Resources.History_New_Invite_Sent, (details as NewInviteSentToRecipient).RecipientEmail);
            }
            if (details is InviteAcceptedByRecipient)
            {
                return Resources.History_Invite_Accepted;
            }
            if (details is RecipientDelegated)
            {
                // A direct cast is enough here because the type test above has already passed.
                var recDel = (RecipientDelegated)details;
                return AuditTrailHelpers.Format(Resources.History_Delegate_Package, recDel.DelegatedFrom.Email, recDel.DelegatedTo.Email);
            }
            if (details is ShareTransmittal)
            {
                return CreateShareTransmittalViaEmailDetails(details as ShareTransmittal);
            }
            // Fallback for payload types with no builder.
            return "";
        }
        /// <summary>
        /// Lists the emails the link was sent to, and adds a second line for the comment only when
        /// the comment has a value.
        /// </summary>
        private static string CreateShareTransmittalViaEmailDetails(ShareTransmittal sharedTransmittal)
        {
            var detailLines = new List<string>();
            detailLines.Add(AuditTrailHelpers.Format(Resources.History_SendLinkViaEmailRecipients, 
                string.Join(", ", sharedTransmittal.Users.Select(x => x.Email))));
            if(sharedTransmittal.Comment.HasValue())
            {
                detailLines.Add(AuditTrailHelpers.Format(Resources.History_SendLinkViaEmailComment,
                    sharedTransmittal.Comment));
            }
            return string.Join(Environment.NewLine, detailLines);
        }
        /// <summary>
        /// The download line comes first. An iteration line follows only for iterations above zero,
        /// so zero or a negative value adds nothing.
        /// </summary>
        private static string CreateDownloadAnswerAttachmentDetails(DownloadRFIAnswerFile answerFile, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();
            detailLines.Add(CreateDownloadContentDetails(answerFile, context, Resources.History_DownloadRFIAnswerFile));
            if (answerFile.AnswerIteration > 0)
            {
                detailLines.Add(AuditTrailHelpers.Format(Resources.History_AnswerIteration, answerFile.AnswerIteration.ToString()));
            }
            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Formats the file name into the resource format the caller passes, so question-file and
        /// answer-file downloads share this code with different wording.
        /// </summary>
        private static string CreateDownloadContentDetails(DownloadContent downloadContent, AuditTrailDetailsContext context, string format)
        {
            return AuditTrailHelpers.Format(format, downloadContent.FileName);
        }

        /// <summary>
        /// Shows the unlocked item by the name an earlier transmittal or draft record stored in the
        /// context, or by its id as text when no name is known, together with the recipient's full
        /// name.
        /// </summary>
        private static string CreateUnlockResponseDetails(UnlockResponse unlockResponse, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();
            var item = context.ItemNames.ContainsKey(unlockResponse.PackageItemId) ? context.ItemNames[unlockResponse.PackageItemId] : unlockResponse.PackageItemId.ToString();
            var recipient = unlockResponse.Recipient;
            var user = HistoryExtensions.GetFullName(recipient);
            detailLines.Add(AuditTrailHelpers.Format(Resources.History_Unlocked, item, user));
            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Builds a header line, an optional pending-count line and one line per response type. For
        /// the header, the advisory flag is checked before the delegate operation kind.
        /// </summary>
        private static string CreateSendResponseDetails(GetAuditResponse.AuditRecord row, Response response, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();

            if(response.IsAdvisory)
            {
                PopulateResponseDetailsForAdvisor(detailLines, row, response);
            }
            else if (row.OperationType == AuditOperationType.RespondOnBehalfOfLoggedInUser)
            {
                PopulateResponseDetailsForDelegate(detailLines, row, response);
            }
            else
            {
                PopulateResponseDetailsForRecipient(detailLines, row, response);
            }

            // The pending line appears only for a positive count. With PendingResponseCount 3 it
            // formats the pending text with "3"; with null or 0 there is no pending line.
            if (response.PendingResponseCount != null)
            {
                if (response.PendingResponseCount > 0 && response.PendingResponseCount != null)
                {
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_ResponsesPending, response.PendingResponseCount.ToString()));
                }
            }
            // Item lines always come after the header and pending lines.
            PopulateResponseItems(detailLines, response, context);

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Same layout as CreateSendResponseDetails, but the header always uses the delegate
        /// wording.
        /// </summary>
        private static string CreateSendDelegateResponseDetails(GetAuditResponse.AuditRecord row, Response response, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();
            PopulateResponseDetailsForDelegate(detailLines, row, response);

            if (response.PendingResponseCount != null)
            {
                if (response.PendingResponseCount > 0 && response.PendingResponseCount != null)
                {
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_ResponsesPending, response.PendingResponseCount.ToString()));
                }
            }
            PopulateResponseItems(detailLines, response, context);

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        private static void PopulateResponseDetailsForAdvisor(List<string> detailLines, GetAuditResponse.AuditRecord row, Response response)
        {
            // A count of exactly 0 means no responses remain, so the final wording is used. A null
            // count is treated as not final.
            string format = response.PendingResponseCount == 0 && response.PendingResponseCount != null
                                ? Resources.History_FinalAdvisoryResponse
                                : Resources.History_AdvisoryResponse;
            detailLines.Add(AuditTrailHelpers.Format(format, HistoryExtensions.GetFullName(row.UserInfo)));
        }

        private static void PopulateResponseDetailsForDelegate(List<string> detailLines, GetAuditResponse.AuditRecord row, Response response)
        {
            string format = response.PendingResponseCount == 0 && response.PendingResponseCount != null
                                ? Resources.History_FinalResponseDelegate
                                : Resources.History_ResponseDelegate;
            // The header names only the first user in OnBehalfOfUsersInfo. If that list is empty,
            // no header line is added at all.
            var delegateFrom = response.OnBehalfOfUsersInfo.FirstOrDefault();
            if (delegateFrom != null)
            {
                detailLines.Add(AuditTrailHelpers.Format(format, HistoryExtensions.GetFullName(delegateFrom)));
            }
        }

        private static void PopulateResponseDetailsForRecipient(List<string> detailLines, GetAuditResponse.AuditRecord row, Response response)
        {
            // Same final-versus-ongoing rule as for advisors: only a non-null count equal to 0
            // picks the final wording.
            string format = response.PendingResponseCount == 0 && response.PendingResponseCount != null
                                ? Resources.History_FinalResponse
                                : Resources.History_Response;
            detailLines.Add(AuditTrailHelpers.Format(format, HistoryExtensions.GetFullName(row.UserInfo)));
        }

        /// <summary>
        /// Groups item names by response type into one line per type. For example, items A and C
        /// approved and B rejected give "&lt;approved label&gt;: A, C" and "&lt;rejected label&gt;:
        /// B". Names come from context.ItemNames, or the item id as text when missing.
        /// </summary>
        private static void PopulateResponseItems(List<string> detailLines, Response response, AuditTrailDetailsContext context)
        {
            var responseTypeNames = new Dictionary<ResponseType, List<string>>();
            foreach (var item in response.ItemResponses)
            {
                if (!responseTypeNames.ContainsKey(item.ResponseType.Type))
                {
                    responseTypeNames.Add(item.ResponseType.Type, new List<string>());
                }
                var itemName = context.ItemNames.ContainsKey(item.PackageItemId) ? context.ItemNames[item.PackageItemId] : item.PackageItemId.ToString();
                responseTypeNames[item.ResponseType.Type].Add(itemName);
            }
            foreach (var nameItem in responseTypeNames)
            {
                // Types without a label are skipped here, because allowPending is false in this
                // call and unlisted types, pending included, map to null.
                var text = GetResponseTypeLabel(nameItem.Key);
                if (text != null)
                {
                    detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", text, string.Join(", ", nameItem.Value.ToArray())));
                }
            }
        }

        /// <summary>
        /// Maps a response type to its label. Unlisted types give null unless allowPending is true,
        /// in which case they show as pending, so callers can either hide or display undecided
        /// items.
        /// </summary>
        private static string GetResponseTypeLabel(ResponseType responseType, bool allowPending = false)
        {
            switch (responseType)
            {
                case ResponseType.Approved:
                    return Resources.Response_Approved;
                case ResponseType.ApprovedAsNoted:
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
                    return allowPending ? Resources.Response_Pending : null;
            }
        }

        /// <summary>
        /// Writes one line per item as "name: label; comment; attachments", where the comment and
        /// attachment parts appear only when present. Passing allowPending true gives every item a
        /// label, so a saved but undecided item still shows as pending.
        /// </summary>
        private static string CreateSavedResponseDetails(GetAuditResponse.User user, Response response, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();
            string format = Resources.History_SavedResponse;
            detailLines.Add(AuditTrailHelpers.Format(format, HistoryExtensions.GetFullName(user)));
            foreach (var item in response.ItemResponses)
            {
                var itemName = context.ItemNames.ContainsKey(item.PackageItemId) ? context.ItemNames[item.PackageItemId] : item.PackageItemId.ToString();
                var text = GetResponseTypeLabel(item.ResponseType.Type, true);
                var details = new List<string>();
                details.Add(text);
                if (!string.IsNullOrWhiteSpace(item.Comment))
                {
                    details.Add(item.Comment);
                }
                if (item.Attachments.Any())
                {
                    var attachmentNames = item.Attachments.Select(a => a.Name);
                    details.Add(string.Format(Resources.History_ResponseAttachments, string.Join(", ", attachmentNames)));
                }
                detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", itemName, string.Join("; ", details.ToArray())));
            }
            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// The first line chooses among four texts, saved or sent times preliminary or not. Answer
        /// text, iteration, attachments and templated properties each add a line only when present.
        /// </summary>
        private static string CreateAnswerDetails(AuditOperationType operationType, Answer answer, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();
            var isPreliminary = answer.AnswerType == PackageQuestionAnswerType.Preliminary;
            var isSaved = operationType == AuditOperationType.SavedRfiAnswer;
            string response = null;
            if (isSaved)
            {
                response = isPreliminary ? Resources.History_PreliminaryAnswerSaved : Resources.History_AnswerSaved;
            }
            else
            {
                response = isPreliminary ? Resources.History_PreliminaryAnswer : Resources.History_Answer;
            }
            detailLines.Add(response);

            if (!string.IsNullOrWhiteSpace(answer.AnswerText))
            {
                detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Response, answer.AnswerText));
            }
            if (answer.Iteration > 0)
            {
                detailLines.Add(AuditTrailHelpers.Format(Resources.History_AnswerIteration, answer.Iteration.ToString()));
            }
            if (answer.Attachments != null && answer.Attachments.Any())
            {
                detailLines.Add(AuditTrailHelpers.Format("{0}: {1}",
                    Resources.Prop_Attachments,
                    string.Join(", ", answer.Attachments.Select(a => a.Name).ToArray()))
                );
            }
            if (answer.TemplatableProperties != null && answer.TemplatableProperties.Any())
            {
                // Properties are printed in full here rather than compared, because the helper is
                // called without a map of earlier values.
                CheckAnswerPropertiesChanges(detailLines, answer.TemplatableProperties, context.EBStorageSettings);
            }
            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Copies answer properties into the draft property shape, keeping the value and the
        /// template fields, so CheckPackagePropertiesChanges can format them. Passing null as the
        /// context map makes every property print as "name: value".
        /// </summary>
        private static void CheckAnswerPropertiesChanges(List<string> detailLines, ICollection<Answer.TemplatableProperty> customProperties, IDictionary<Guid, EBStorageSettings> eBStorageSettings)
        {
            if (customProperties == null || !customProperties.Any())
            {
                return;
            }

            var propertities = customProperties.Select(p => new OutgoingPackageDraft.TemplatableProperty()
            {
                Value = p.Value,
                Template = new OutgoingPackageDraft.TemplatableProperty.PropertyTemplate()
                {
                    DataType = p.Template.DataType,
                    IsMultiValue = p.Template.IsMultiValue,
                    IsValueRequired = p.Template.IsValueRequired,
                    Name = p.Template.Name,
                    SequenceNumber = p.Template.SequenceNumber
                }
            }).ToList();
            CheckPackagePropertiesChanges(detailLines, propertities, null, eBStorageSettings);
        }

        /// <summary>
        /// Writes one line per property in SequenceNumber order. When propertiesContext holds an
        /// earlier value for that SequenceNumber, a line appears only if the formatted value
        /// changed; otherwise the property is printed in full. The new value is then stored, so the
        /// next save in the run compares against it.
        /// </summary>
        private static void CheckPackagePropertiesChanges(List<string> detailLines, ICollection<OutgoingPackageDraft.TemplatableProperty> customProperties, Dictionary<int, string> propertiesContext, IDictionary<Guid, EBStorageSettings> eBStorageSettings)
        {
            if (customProperties == null || !customProperties.Any())
            {
                return;
            }

            var sortedProperties = customProperties.OrderBy(x => x.Template.SequenceNumber);
            foreach (var property in sortedProperties)
            {
                // The raw value is split into its parsed values for the data type. Some types
                // replace each value below before the values are joined.
                var parsedValues = PropertyConverter.ParsePropertyValues(property.Value, property.Template.DataType);
                switch (property.Template.DataType)
                {
                    case AttributeDataType.ValueWithJustification:
                        parsedValues = parsedValues.Select(x =>
                        {
                            // Each value is a JSON object with Value and Justification and is
                            // shown as "[value - justification]".
                            var valueWithJustification = JsonConvert.DeserializeObject<ValueWithJustification>(x);
                            return AuditTrailHelpers.Format("[{0} - {1}]", valueWithJustification.Value, valueWithJustification.Justification);
                        }).ToList();
                        break;
                    case AttributeDataType.EbDocument:
                        // Reference-type values are ids that are turned into display text through
                        // the storage settings. See CreateEbObjectLinks for what happens on lookup
                        // errors.
                        parsedValues = CreateEbObjectLinks(eBStorageSettings, EbObjectClassType.Document, parsedValues);
                        break;
                    case AttributeDataType.EbLocation:
                        parsedValues = CreateEbObjectLinks(eBStorageSettings, EbObjectClassType.Location, parsedValues);
                        break;
                    case AttributeDataType.EbProject:
                        parsedValues = CreateEbObjectLinks(eBStorageSettings, EbObjectClassType.Project, parsedValues);
                        break;
                    case AttributeDataType.EbTag:
                        parsedValues = CreateEbObjectLinks(eBStorageSettings, EbObjectClassType.Tag, parsedValues);
                        break;
                }

                // Multiple values join with "; ", so ["a", "b"] becomes "a; b". That joined string
                // is what gets compared and stored.
                var newValue = string.Join("; ", parsedValues);

                // The map is keyed by SequenceNumber, not by name, so two properties with the same
                // sequence number would read and overwrite each other's stored value.
                if (propertiesContext != null && propertiesContext.ContainsKey(property.Template.SequenceNumber))
                {
                    CheckPropertyChange(detailLines, property.Template.Name, newValue, propertiesContext[property.Template.SequenceNumber]);
                }
                else
                {
                    detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", property.Template.Name, newValue));
                }

                if (propertiesContext != null)
                {
                    propertiesContext[property.Template.SequenceNumber] = newValue;
                }
            }
        }

        /// <summary>
        /// Groups the ids by the repository key PWRFI.GroupEbObjectsByRepository assigns, and
        /// resolves each group with the settings stored under that key.
        /// </summary>
        private static ICollection<string> CreateEbObjectLinks(IDictionary<Guid, EBStorageSettings> assetWiseConfiguration, EbObjectClassType objectType,
            IEnumerable<string> ids)
        {
            var groupedIds = PWRFI.GroupEbObjectsByRepository(assetWiseConfiguration, ids);
            // Without any settings, nothing is resolved, and the grouped ids are returned as plain
            // strings.
            if (assetWiseConfiguration == null)
            {
                return groupedIds.SelectMany(id => id.Value).Select(i => i.ToString()).ToList();
            }
            List<string> result = new List<string>();
            foreach (var id in groupedIds)
            {
                // Groups whose key has no settings entry are left out of the result entirely.
                if (assetWiseConfiguration.ContainsKey(id.Key))
                {
                    result.AddRange(CreateEbObjectLinks(assetWiseConfiguration[id.Key], objectType, id.Value));
                }
            }
            return result;
        }

        /// <summary>
        /// Resolves one group of ids. Errors become a one-element list holding an error text, so
        /// the property line still renders and shows the failure.
        /// </summary>
        private static ICollection<string> CreateEbObjectLinks(EBStorageSettings assetWiseConfiguration, EbObjectClassType objectType,
            IEnumerable<int> ids)
        {
            try
            {
                // ToList runs inside the try, so errors raised while the deferred projection in
                // CreateEbObjectUrls runs are caught here too.
                return CreateEbObjectUrls(assetWiseConfiguration, objectType, ids.ToArray()).ToList();
            }
            catch (FormatException formatException)
            {
                // An id that could not be parsed is written to the trace output and replaced by
                // the parsing error resource.
                System.Diagnostics.Trace.WriteLine("Unrecognized attribute values.");
                System.Diagnostics.Trace.WriteLine(formatException.ToString());
                return new[] { Resources.ErrorAssetWiseAttributeIdParsing };
            }
            catch (WSGSharp.Error error1)
            {
                // Errors of type WSGSharp.Error become their message as extracted by
                // PWRFI.ExtractAssetWiseExceptionMessage.
                return new[] { PWRFI.ExtractAssetWiseExceptionMessage(error1) };
            }
        }

        /// <summary>
        /// Looks the ids up with a client built from the settings. Null settings give an empty
        /// list, so the property shows no values.
        /// </summary>
        private static IEnumerable<string> CreateEbObjectUrls(EBStorageSettings ebStorage, EbObjectClassType objectType, IEnumerable<int> ids)
        {
            if (ebStorage == null)
            {
                return new List<string>();
            }

            var assetWiseConfiguration = ebStorage.ToAssetWiseConfiguration();
            var client = EbClient.CreateInstance(assetWiseConfiguration);
            try
            {
                // AsyncBridge.Await lets this synchronous method use the client's async call.
                // Objects without a display name show their Id; the others show the description of
                // their value-list entry. This projection is deferred and runs when the caller
                // enumerates it.
                return AsyncBridge.Await(() => client.GetEbObjectsAsync(assetWiseConfiguration, objectType, ids))
                .Select(o => o.DisplayName == null ? o.Id : PWRFI.CreateEBValueListEntry(ebStorage.Id, o).Description);
            }
            catch (AggregateException ex)
            {
                // Rethrows the first wrapped exception so the caller's FormatException and
                // WSGSharp.Error handlers can match it; an AggregateException would match neither.
                throw ex.InnerExceptions.First();
            }
        }
        
        /// <summary>
        /// The first line chooses among accepted or rejected times preliminary or not. Message and
        /// iteration lines follow when present.
        /// </summary>
        private static string CreateAnswerReactionDetails(AnswerReaction answerReaction, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();
            var isApproved = answerReaction.ReactionType == PackageQuestionAnswerReactionType.Approved;
            var isPreliminary = answerReaction.AnswerType == PackageQuestionAnswerType.Preliminary;
            string response = null;
            if (isApproved)
            {
                response = isPreliminary ? Resources.History_PreliminaryAccepted : Resources.History_AnswerAccepted;
            }
            else
            {
                response = isPreliminary ? Resources.History_PreliminaryRejected : Resources.History_AnswerRejected;
            }
            detailLines.Add(response);
            
            if (!string.IsNullOrWhiteSpace(answerReaction.ReactionText))
            {
                detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Message, answerReaction.ReactionText));
            }
            if (answerReaction.Iteration > 0)
            {
                detailLines.Add(AuditTrailHelpers.Format(Resources.History_AnswerIteration, answerReaction.Iteration.ToString()));
            }
            // The due-date change line is considered only when both old and new dates are set. The
            // dates are already formatted text, so they bypass the escaping path.
            if (answerReaction.OldResponseDueDate != null && answerReaction.NewResponseDueDate != null)
            {
                CheckPropertyChange(detailLines, Resources.Prop_ResponseDueDate,
                                    answerReaction.NewResponseDueDate.Value.ToAuditDetailsString(context),
                                    answerReaction.OldResponseDueDate.Value.ToAuditDetailsString(context),
                                    escapeHtml: false);
            }
            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// The body is one of four texts, rejected or approved times preliminary or not.
        /// </summary>
        private static string CreateAnswerReviewDetails(AnswerReviewResponse answerReview)
        {
            var detailLines = new List<string>();
            var rejectedReview = answerReview.ReviewType == AnswerReviewResponse.AnswerReviewResponseStatus.Rejected;
            var isPreliminary = answerReview.AnswerType == PackageQuestionAnswerType.Preliminary;
            var body = rejectedReview
                           ? isPreliminary ? Resources.Label_Preliminary_Draft_Response_Was_Rejected : Resources.Label_Draft_Response_Was_Rejected
                           : (isPreliminary
                                  ? Resources.Label_Preliminary_Draft_Response_Was_Approved
                                  : Resources.Label_Draft_Response_Was_Approved);
            detailLines.Add(body);
            // A review comment is shown only for rejections; a comment on an approval is left out.
            if(rejectedReview && answerReview.ReviewComment.HasValue())
            {
                detailLines.Add(AuditTrailHelpers.Format(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Message, answerReview.ReviewComment)));
            }
            
            return string.Join(Environment.NewLine, detailLines);
        }

        /// <summary>
        /// The reviewer's email appears only when the request was sent. Any other request state
        /// gives the cancellation text, whether the answer is preliminary or not.
        /// </summary>
        private static string CreateAnswerReviewRequestDetails(AnswerReviewRequest answerReviewRequest)
        {
            var detailLines = new List<string>();
            var sendForReview = answerReviewRequest.RequestState == AnswerReviewRequest.AnswerReviewRequestStatus.Sent;
            var isPreliminary = answerReviewRequest.AnswerType == PackageQuestionAnswerType.Preliminary;
            var body = sendForReview
                           ? isPreliminary
                                 ? string.Format(Resources.Label_Preliminary_Draft_Response_Sent_For_Approval_To_0, answerReviewRequest.ReviewerInfo.Email)
                                 : string.Format(Resources.Label_Draft_Response_Sent_For_Approval_To_0, answerReviewRequest.ReviewerInfo.Email)
                           : Resources.Label_Request_Appoval_Request_Was_Cancelled;

            detailLines.Add(body);
            // As with reviews, the comment is shown only for requests that were sent.
            if (sendForReview && answerReviewRequest.ReviewRequestComment.HasValue())
            {
                detailLines.Add(AuditTrailHelpers.Format(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Message, answerReviewRequest.ReviewRequestComment)));
            }  
            return string.Join(Environment.NewLine, detailLines);
        }

    /// <summary>
    /// Lists the forwarded package's subject, recipients, comment and classification. Recipients,
    /// comment and classification each appear only when present.
    /// </summary>
    private static string CreateForwardPackageDetails(ForwardPackage forwardPackage, AuditTrailDetailsContext context)
    {
      var detailLines = new List<string>();

     
      var newPackage = forwardPackage.NewPackage;
      detailLines.Add(Resources.Forwarding_Package);
      detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Subject, newPackage.Name));
      if (forwardPackage.Recipients != null && forwardPackage.Recipients.Count > 0)
      {
        detailLines.Add(AuditTrailHelpers.Format(Resources.History_PackageRecipients, GetRecipientNames(forwardPackage.Recipients)));
      }

      if (newPackage.Comment.HasValue())
      {
        detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Comments, newPackage.Comment));
      }
      if(newPackage.ClassificationLabel.HasValue())
      {
        detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Classification, newPackage.ClassificationLabel));
      }

      return string.Join(Environment.NewLine, detailLines.ToArray());
    }

    /// <summary>
    /// Shows the forwarded subject, the recipients who must respond, the single question's details
    /// and the classification.
    /// </summary>
    private static string CreateForwardRFIDetails(ForwardRFI forwardRFI, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();

            var newPackage = forwardRFI.NewPackage;
            detailLines.Add(Resources.History_ForwardedDraft);
            detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Subject, newPackage.Name));
            if (forwardRFI.Recipients != null)
            {
                // Only recipients with IsRespRequired true are listed, and a null flag counts as
                // false.
                var questionRecipients = forwardRFI.Recipients.Where(r => r.IsRespRequired ?? false);
                // Materializes the filtered recipients once so Any and the name list below do not
                // run the filter twice.
                var outgoingPackageRecipients = questionRecipients as OutgoingPackageRecipient[] ?? questionRecipients.ToArray();
                if (outgoingPackageRecipients.Any())
                {
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_RecipientsAdded, GetRecipientNames(outgoingPackageRecipients)));
                }                
            }

            // Question details are shown only when exactly one question is forwarded, and that
            // question becomes context.LastSavedRFIQuestion, the baseline for later question edits
            // in RFI draft saves.
            if (forwardRFI.Questions != null && 1 == forwardRFI.Questions.Count)
            {
                context.LastSavedRFIQuestion = forwardRFI.Questions.First();
                if (!string.IsNullOrWhiteSpace(context.LastSavedRFIQuestion.Text))
                {
                    detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Question, context.LastSavedRFIQuestion.Text));
                }

                // The found-by line needs both a non-blank finder and a date. The finder goes
                // through the helper, while the formatted date is passed to plain string.Format.
                if (!string.IsNullOrWhiteSpace(context.LastSavedRFIQuestion.FoundBy) && null != context.LastSavedRFIQuestion.FoundDate)
                {
                    detailLines.Add(string.Format(Resources.History_IdentifiedBy_On,
                        AuditTrailHelpers.Format("{0}", context.LastSavedRFIQuestion.FoundBy),
                        context.LastSavedRFIQuestion.FoundDate.Value.ToAuditDetailsString(context, true)));
                }

                // Priorities without a label give null and add no line.
                var priorityLabel = GetPriorityLabel(context.LastSavedRFIQuestion.Priority);
                if (priorityLabel != null)
                {
                    detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Priority, priorityLabel));
                }
            }

            if (!string.IsNullOrWhiteSpace(newPackage.ClassificationLabel))
            {
                detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Classification, newPackage.ClassificationLabel));
            }

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// The header says reviewers or responders depending on the removal type. Any removal that
        /// is not a RemoveAdditionalReviewer is cast to RemoveAnswerAdvisors, so a third subtype
        /// would make that cast throw.
        /// </summary>
        private static string CreateAdditionalReviewerDetails(RemovePackageReviewers removeAdditionalReviewer)
        {
            var detailLines = new List<string>();
            var removeAdditionalReviewers = removeAdditionalReviewer as RemoveAdditionalReviewer;
            detailLines.Add(AuditTrailHelpers.Format((removeAdditionalReviewers != null ? Resources.History_AdditionalReviewersRemoved : Resources.History_AdditionalRespondersRemoved),
                string.Join(", ", removeAdditionalReviewer.Reviewers.Select(r => r.User.Email).ToArray())));
            if (removeAdditionalReviewers != null)
            {
                if (removeAdditionalReviewers.PackageItems != null)
                {
                    // Item names are listed only for reviewer removals that carry items.
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_AdditionalReviewItems,
                        string.Join(", ", removeAdditionalReviewers.PackageItems.Select(i => i.Name).ToArray())));
                }
            }
            else
            {
                // Advisor removals report the answer iteration instead, and only when it is above
                // zero.
                var answerIteration = ((RemoveAnswerAdvisors) removeAdditionalReviewer).Answer.Iteration;
                if (answerIteration > 0)
                {
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_AnswerIteration, answerIteration.ToString()));
                }
            }

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Handles both additions. AddAdditionalReviewers lists items and consolidator details.
        /// AddAnswerAdvisor reports its answer's consolidator status and iteration. Both end with
        /// the message, when there is one, and the due date.
        /// </summary>
        private static string CreateAdditionalReviewerDetails(AuditTrailDetailsContext context, AddPackageReviewers addAdditionalReviewers)
        {
            var detailLines = new List<string>();
            var addAdditionalReviewers2 = addAdditionalReviewers as AddAdditionalReviewers;
            detailLines.Add(AuditTrailHelpers.Format((addAdditionalReviewers2 != null ? Resources.History_AdditionalReviewersAdded : Resources.History_AdditionalRespondersAdded),
                string.Join(", ", addAdditionalReviewers.Reviewers.Select(r => r.User.Email).ToArray())));
            if (addAdditionalReviewers2 != null)
            {
                // Only the first item is checked to decide whether the reviewers were added for a
                // consolidator's response.
                var item = addAdditionalReviewers2.PackageItems != null ? addAdditionalReviewers2.PackageItems.FirstOrDefault() : null;
                if (item != null && item.IsConsolidatorResponse)
                {
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_Assigned_Consolidator, item.Recipient.Email));
                }
                if (addAdditionalReviewers2.Reviewers.Any(x => x.IsConsolidator))
                {
                    detailLines.Add(Resources.History_Reviewer_Marked_As_Consolidator);
                }
                if (addAdditionalReviewers2.PackageItems != null)
                {
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_AdditionalReviewItems,
                        string.Join(", ", addAdditionalReviewers2.PackageItems.Select(i => i.Name).ToArray())));
                }
            }
            else
            {
                // Any other AddPackageReviewers that is not an AddAnswerAdvisor gets only the
                // header, message and due-date lines.
                var addAnswerAdvisors = addAdditionalReviewers as AddAnswerAdvisor;
                if (addAnswerAdvisors != null)
                {
                    if (addAnswerAdvisors.Answer.IsConsolidatorAnswer)
                    {
                        detailLines.Add(AuditTrailHelpers.Format(Resources.History_Assigned_Consolidator, addAnswerAdvisors.Answer.Recipient.Email));
                    }
                    if (addAnswerAdvisors.Reviewers.Any(x => x.IsConsolidator))
                    {
                        detailLines.Add(Resources.History_Marked_As_Consolidator);
                    }
                    var answerIteration = addAnswerAdvisors.Answer.Iteration;
                    if (answerIteration > 0)
                    {
                        detailLines.Add(AuditTrailHelpers.Format(Resources.History_AnswerIteration, answerIteration.ToString()));
                    }
                }
            }
            if (!string.IsNullOrWhiteSpace(addAdditionalReviewers.Message))
            {
                detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Message, addAdditionalReviewers.Message));
            }
            // The due-date line is always added, even when the other optional lines are missing.
            detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", string.Format(Resources.Prop_ResponseDueDate), addAdditionalReviewers.DueDate.ToAuditDetailsString(context)));

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Names who recalled the package and adds the reason on a second line only when it is not
        /// null or empty.
        /// </summary>
        private static string CreateRecallPackageDetails(RecallPackage recallPackage)
        {
            var detailLines = new List<string>();
            detailLines.Add(AuditTrailHelpers.Format(Resources.History_RecalledPackage, HistoryExtensions.GetFullName(recallPackage.RecalledByUser)));
            if (!string.IsNullOrEmpty(recallPackage.RecallReason))
            {
                detailLines.Add(
                    AuditTrailHelpers.Format("{0}: {1}",
                        Resources.Prop_RecallReason,
                        recallPackage.RecallReason)
                        );
            }
            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// The rejecting user comes from the audit row rather than from the payload. The reason is
        /// added only when not null or empty.
        /// </summary>
        private static string CreateRejectPackageDetails(GetAuditResponse.User user, RejectPackage rejectPackage)
        {
            var detailLines = new List<string>();
            detailLines.Add(AuditTrailHelpers.Format(Resources.History_RejectedPackage, HistoryExtensions.GetFullName(user)));
            if (!string.IsNullOrEmpty(rejectPackage.RejectReason))
            {
                detailLines.Add(
                    AuditTrailHelpers.Format("{0}: {1}",
                        Resources.Prop_RejectReason,
                        rejectPackage.RejectReason)
                        );
            }
            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// The header combines the package name, the issuer's full name and the issuer's
        /// organization name. Recipients are added when the list has entries.
        /// </summary>
        private static string CreateReceiveRfiDetails(ReceiveRfi package, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();
            var createdByUser = package.Package.IssuedBy;
            detailLines.Add(AuditTrailHelpers.Format(Resources.History_ReceivedRfi, package.Package.Name, HistoryExtensions.GetFullName(createdByUser), createdByUser.Organization.Name));
            if (package.Recipients != null && package.Recipients.Count > 0)
            {
                detailLines.Add(AuditTrailHelpers.Format(Resources.History_PackageRecipients, GetRecipientNames(package.Recipients)));
            }
            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// RFI recipients are listed by full name, while transmittal recipients below are listed by
        /// email.
        /// </summary>
        private static string GetRecipientNames(IEnumerable<ReceiveRfi.Recipient> collection)
        {
            return string.Join(", ", collection.Select(r => HistoryExtensions.GetFullName(r.User)).ToArray());
        }

        /// <summary>
        /// Besides building the text, this stores every item's name in context.ItemNames so later
        /// records in the run can show item names.
        /// </summary>
        private static string CreateReceiveTransmittalDetails(ReceiveTransmittal package, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();
            var createdByUser = package.Package.IssuedBy;
            detailLines.Add(AuditTrailHelpers.Format(Resources.History_ReceivedTransmittal, package.Package.Name, HistoryExtensions.GetFullName(createdByUser), createdByUser.Organization.Name));
            detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Purpose, package.Package.PurposeName));
            if (package.Recipients != null && package.Recipients.Count > 0)
            {
                detailLines.Add(AuditTrailHelpers.Format(Resources.History_PackageRecipients, GetRecipientNames(package.Recipients)));
            }
            foreach (var item in package.Items)
            {
                // The indexer overwrites, so a later transmittal record with the same item id
                // replaces the stored name.
                context.ItemNames[item.Id] = item.Name;
            }
            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        private static string GetRecipientNames(ICollection<ReceiveTransmittal.Recipient> collection)
        {
            return string.Join(", ", collection.Select(r => r.User.Email).ToArray());
        }

        /// <summary>
        /// Finds a display name when the user lookup gave "&lt;system&gt;". The payload is
        /// deserialized a second time. An acknowledgement gives the recipient's full name, a recall
        /// gives the recalling user's name, and every other case, or a missing name, gives the
        /// system label.
        /// </summary>
        private static string GetRecipientNameFromDetails(GetAuditResponse.AuditRecord row)
        {
            var details = AuditDataDeserializer.Deserialize(row.OperationDataType, row.OperationData);
            var acknowledged = details as RecipientAcknowledged;
            if (acknowledged != null)
            {
                return !acknowledged.RecipientFullName.HasValue()
                    ? Resources.History_System
                    : acknowledged.RecipientFullName;
            }
            var recall = details as RecallPackage;
            if (recall != null)
            {
                return recall.RecalledByUser == null
                    ? Resources.History_System
                    : HistoryExtensions.GetFullName(recall.RecalledByUser);
            }
            return Resources.History_System;
        }

        /// <summary>
        /// Labels the file type, falling back to the enum name for types without a label, and
        /// formats the result as "label (file name)".
        /// </summary>
        private static string CreateSubmitFileDetails(SubmitFile submitFile)
        {
            string name = null;
            switch (submitFile.FileType)
            {
                case PackageFileType.CoverLetter: name = Resources.FileType_CoverLetter; break;
                case PackageFileType.IssuedBinaryFiles: name = Resources.FileType_PackageDocumentsFile; break;
                case PackageFileType.Responses: name = Resources.FileType_PackageResponsesFile; break;
                default:
                    name = submitFile.FileType.ToString(); break;

            }
            return AuditTrailHelpers.Format("{0} ({1})", name, submitFile.Name);
        }

        /// <summary>
        /// Maps an issue status to its label. Any unlisted status shows its enum name.
        /// </summary>
        private static string CreatePackageIssueStatusDetails(PackageIssue packageIssue)
        {
            switch (packageIssue.IssueStatus)
            {
                case IssueStatus.NotIssued: return Resources.Status_NotIssued;
                case IssueStatus.BeingIssued: return Resources.Status_BeingIssued;
                case IssueStatus.Issued: return Resources.Status_Issued;
                case IssueStatus.SentForReview: return Resources.Status_SentForReview;
                case IssueStatus.Recalled: return Resources.Status_Recalled;
                case IssueStatus.IssuedAndReacted: return Resources.Status_IssuedAndReacted;
                case IssueStatus.ReceivedForReview: return Resources.Status_ReceivedForReview;
                default:
                    return packageIssue.IssueStatus.ToString();
            }
        }

        /// <summary>
        /// Formats success or failure text with the recipients' emails, comma separated. The
        /// overload below does the same for transmittal recipients.
        /// </summary>
        private static string CreateSendPackageDetails(bool success, ICollection<SendRFI.Recipient> recipients, AuditTrailDetailsContext context)
        {
            return AuditTrailHelpers.Format(success ? Resources.History_SendSucceded : Resources.History_SendFailed,
                string.Join(", ", recipients.Select(r => r.User.Email)));
        }
        private static string CreateSendPackageDetails(bool success, ICollection<SendTransmittal.Recipient> recipients, AuditTrailDetailsContext context)
        {
            return AuditTrailHelpers.Format(success ? Resources.History_SendSucceded : Resources.History_SendFailed,
                string.Join(", ", recipients.Select(r => r.User.Email)));
        }

        /// <summary>
        /// Chooses the first line of a new draft from how it was created. Template and base
        /// template share one text, and any unlisted type falls back to the plain new-draft text.
        /// </summary>
        private static string BuildUsedTemplateTypeString(SaveDraft.UsedTemplateType templateType, string templateSubject, string templateCode)
        {
            switch (templateType)
            {
                case SaveDraft.UsedTemplateType.New:
                    return Resources.History_NewDraft;
                case SaveDraft.UsedTemplateType.Template:
                case SaveDraft.UsedTemplateType.BaseTemplate:
                    return AuditTrailHelpers.Format(Resources.History_NewDraftFromTemplate, templateSubject, templateCode);
                case SaveDraft.UsedTemplateType.ForwardedPackage:
                    return AuditTrailHelpers.Format(Resources.History_NewDraftForwarded, templateSubject, templateCode);
                case SaveDraft.UsedTemplateType.NewPackageVersion:
                {
                    return AuditTrailHelpers.Format(Resources.History_NewVersionDraft,
                                                    templateSubject,
                                                    templateCode);
                }
            }

            return Resources.History_NewDraft;
        }

        /// <summary>
        /// On the first save in a run, describes the whole draft. On later saves, writes only the
        /// differences against context.LastSavedState. Afterwards it stores this save as the new
        /// baseline and records created recipients' emails for later id lookups.
        /// </summary>
        private static string CreateSaveDraftDetails(SaveDraft saveDraft, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();
            string oldPurposeTemplateName = null;
            string oldCoverLetterName = null;
            // A null LastSavedState means no earlier transmittal draft save has been seen in this
            // run.
            if (context.LastSavedState == null)
            {
                detailLines.Add(BuildUsedTemplateTypeString(saveDraft.TemplateType, saveDraft.TemplateSubject, saveDraft.TemplateCode));

                detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Subject, saveDraft.Package.Name));
                if (!String.IsNullOrEmpty(saveDraft.Package.PackagePurposeTemplateName))
                {
                    detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Purpose, saveDraft.Package.PackagePurposeTemplateName));
                }
                if (!string.IsNullOrWhiteSpace(saveDraft.Package.ClassificationLabel))
                {
                    detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Classification, saveDraft.Package.ClassificationLabel));
                }
                if (!string.IsNullOrWhiteSpace(saveDraft.Package.Comment))
                {
                    detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Comments, saveDraft.Package.Comment));
                }
                if (saveDraft.Package.IsConfidential)
                {
                    detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Confidentiality, Resources.Label_TurnedOn));
                }
                // A set row id adds both the matrix file name and the row name, with null names
                // shown as empty text.
                if (saveDraft.Package.DxmRowId != null)
                {
                    detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_DxmFileName, saveDraft.Package.DxMatrixFileName ?? String.Empty));
                    detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_DxmRow, saveDraft.Package.DxmRowName ?? String.Empty));
                }
                if (saveDraft.RecipientsCreated != null && saveDraft.RecipientsCreated.Count > 0)
                {
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_RecipientsAdded, GetRecipientNames(saveDraft.RecipientsCreated)));
                }
                // Files must be registered before items, because an item without a name takes the
                // name of its file from context.FileNames.
                CreateFilesAddedLines(context, detailLines, saveDraft);
                CreateItemsAddedLines(context, detailLines, saveDraft);
                CreateFoldersAddedLine(context, detailLines, saveDraft.FoldersCreated);
            }
            else
            {
             var oldPackage = context.LastSavedState.Package;

                if (oldPackage != null)
                {
                    // The previous purpose and cover-letter names are kept so they can be carried
                    // into the stored state at the end when this save leaves them out.
                    oldPurposeTemplateName = oldPackage.PackagePurposeTemplateName;
                    oldCoverLetterName = oldPackage.CoverLetterTemplateFileName;
                }
                if (saveDraft.Package != null && oldPackage != null)
                {
                    var package = saveDraft.Package;
                    // Each comparison adds a line only when the texts differ; see
                    // CheckPropertyChange.
                    CheckPropertyChange(detailLines, Resources.Prop_Subject, package.Name, oldPackage.Name);
                    CheckPropertyChange(detailLines, Resources.Prop_Code, package.Code, oldPackage.Code);
                    CheckPropertyChange(detailLines, Resources.Prop_Comments, package.Comment, oldPackage.Comment);
                    CheckPropertyChange(detailLines, Resources.Prop_Classification, package.ClassificationLabel, oldPackage.ClassificationLabel);
                    CheckPropertyChange(detailLines, Resources.Prop_Confidentiality,
                        saveDraft.Package.IsConfidential ? Resources.Label_TurnedOn : Resources.Label_TurnedOff,
                        context.LastSavedState.Package.IsConfidential ? Resources.Label_TurnedOn : Resources.Label_TurnedOff);
                    // When the row changes, the file line is shown as a change only if the matrix
                    // id also changed. Otherwise the file name is printed alone for context,
                    // followed by the row change.
                    if (oldPackage.DxmRowId != package.DxmRowId)
                    {
                        if (oldPackage.DxMatrixId != package.DxMatrixId)
                        {
                            detailLines.Add(AuditTrailHelpers.Format(Resources.History_PropertyChange,
                                Resources.Prop_DxmFileName, package.DxMatrixFileName ?? String.Empty,
                                    oldPackage.DxMatrixFileName ?? String.Empty));
                        }
                        else
                        {
                            detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_DxmFileName, package.DxMatrixFileName ?? String.Empty));
                        }
                        
                        detailLines.Add(AuditTrailHelpers.Format(Resources.History_PropertyChange,
                                                                        Resources.Prop_DxmRow,
                                                                        package.DxmRowName ?? String.Empty,
                                                                        oldPackage.DxmRowName ?? String.Empty));
                    }
                    // The purpose is compared only when this save carries a purpose template id. A
                    // save without one reports no purpose change.
                    if (package.PackagePurposeTemplateGuid != null)
                    {
                        oldPurposeTemplateName = package.PackagePurposeTemplateName;
                        CheckPropertyChange(detailLines, Resources.Prop_Purpose, package.PackagePurposeTemplateName, oldPackage.PackagePurposeTemplateName);
                    }
                    // Likewise, the cover letter is compared only when this save names one.
                    if(!String.IsNullOrEmpty(package.CoverLetterTemplateFileName))
                    {
                        oldCoverLetterName = package.CoverLetterTemplateFileName;
                        CheckPropertyChange(detailLines, Resources.Prop_CoverLetter, package.CoverLetterTemplateFileName, oldPackage.CoverLetterTemplateFileName);
                    }
                    // Issue date, acknowledgement and response due settings are compared field by
                    // field in their own helpers.
                    CheckIssueDateChange(context, detailLines, saveDraft.Package, oldPackage);
                    CheckAcknowledgeDueChange(context, detailLines, saveDraft.Package, oldPackage);
                    CheckResponseDueChange(context, detailLines, saveDraft.Package, oldPackage);
                }
                if (saveDraft.RecipientsCreated != null && saveDraft.RecipientsCreated.Count > 0)
                {
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_RecipientsAdded, GetRecipientNames(saveDraft.RecipientsCreated)));
                }
                if (saveDraft.RecipientsUpdated != null && saveDraft.RecipientsUpdated.Count > 0)
                {
                    // Updated and deleted recipients are identified only by id, so they are shown
                    // by the emails earlier saves stored in context.RecipientNames, with unknown
                    // ids counted.
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_RecipientsUpdated, GetRecipientNames(saveDraft.RecipientsUpdated.Select(r => r.Id), context)));
                }
                if (saveDraft.RecipientsDeleted != null && saveDraft.RecipientsDeleted.Count > 0)
                {
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_RecipientsRemoved, GetRecipientNames(saveDraft.RecipientsDeleted, context)));
                }
                CreateFilesAddedLines(context, detailLines, saveDraft);
                // The ids of items created in this save are returned so the modification step
                // skips them. Their values were just printed as new.
                var justAdded = CreateItemsAddedLines(context, detailLines, saveDraft);
                CreateItemsModifiedLines(context, detailLines, saveDraft, justAdded);
                if (saveDraft.ItemsDeleted != null && saveDraft.ItemsDeleted.Count > 0)
                {
                    // Deletions and moves report only a count, through the History_0_Files format.
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_ItemsDeleted, string.Format(Resources.History_0_Files, saveDraft.ItemsDeleted.Count)));
                }
                if (saveDraft.ItemsMoved != null && saveDraft.ItemsMoved.Count > 0)
                {
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_ItemsMoved, string.Format(Resources.History_0_Files, saveDraft.ItemsMoved.Count)));
                }
                CreateFoldersAddedLine(context, detailLines, saveDraft.FoldersCreated);
                if (saveDraft.FoldersDeleted != null && saveDraft.FoldersDeleted.Count > 0)
                {
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_FoldersDeleted, GetFolderPaths(context, saveDraft.FoldersDeleted)));
                }
                if (saveDraft.FoldersRenamed != null && saveDraft.FoldersRenamed.Count > 0)
                {
                    // All old paths are captured before any rename is applied, so a renamed parent
                    // does not leak its new name into a child's old path.
                    var oldNames = new Dictionary<Guid, string>();
                    foreach (var item in saveDraft.FoldersRenamed)
                    {
                        oldNames[item.Id] = CreateFolderPath(context, item.Id);
                    }
                    foreach (var item in saveDraft.FoldersRenamed)
                    {
                        // The new name is stored before the new path is built, so the change line
                        // shows the full new path against the captured old one.
                        context.FolderNames[item.Id] = item.Name;
                        CheckPropertyChange(detailLines, Resources.History_FolderRenamed, CreateFolderPath(context, item.Id), oldNames[item.Id]);
                    }
                }
            }
            if (saveDraft.Package != null)
            {
                // The state is stored only when this save has a package, so the next save compares
                // against the last save that had one. The saved object itself becomes the
                // baseline.
                context.LastSavedState = saveDraft;
                if (oldPurposeTemplateName != null)
                {
                    // Writing the carried-over names into the stored state means a later save that
                    // omits the purpose or cover letter still compares against the last known
                    // name, not against null.
                    context.LastSavedState.Package.PackagePurposeTemplateName = oldPurposeTemplateName;
                }
                if (oldCoverLetterName != null) {
                    context.LastSavedState.Package.CoverLetterTemplateFileName = oldCoverLetterName;
                }
            }
            if (saveDraft.RecipientsCreated != null)
            {
                foreach (var item in saveDraft.RecipientsCreated)
                {
                    // Recipients created here become resolvable by id only for later saves. This
                    // save's own update and delete lines were already built above.
                    context.RecipientNames[item.Id] = item.Recipient.Email;
                }
            }
            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Records each created item's name and attributes in the context and writes at most five
        /// "created" lines. Returns the set of created ids, or null when there are none.
        /// </summary>
        private static HashSet<Guid> CreateItemsAddedLines(AuditTrailDetailsContext context, List<string> detailLines, SaveDraft saveDraft)
        {
            int index = 0;
            HashSet<Guid> justAdded;
            if (saveDraft.ItemsCreated == null || saveDraft.ItemsCreated.Count == 0)
            {
                // A null result tells CreateItemsModifiedLines that no item was created in this
                // save.
                return null;
            }
            index = 0;
            justAdded = new HashSet<Guid>();
            foreach (var item in saveDraft.ItemsCreated)
            {
                var id = item.Id;
                // An item's attributes are the save's attributes whose ItemId matches it. A null
                // attribute list counts as empty.
                var attributes = (saveDraft.Attributes ?? new SaveDraft.Attribute[] { }).Where(a => a.ItemId == id).ToList();
                justAdded.Add(id);
                var itemName = item.Name;
                // A missing item name falls back to the name of its file recorded by
                // CreateFilesAddedLines, then to the id as text.
                if (string.IsNullOrEmpty(itemName))
                {
                    if (context.FileNames.ContainsKey(item.FileId))
                    {
                        itemName = context.FileNames[item.FileId];
                    }
                    else
                    {
                        itemName = id.ToString();
                    }
                }
                context.ItemNames[id] = itemName;
                // Attribute values are stored per item by attribute id after date formatting and
                // escaping. ToDictionary throws if one item lists the same attribute id twice.
                context.ItemAttributes[id] = attributes.ToDictionary(a => a.Id, a => PrepareAttributeValue(context, a.Val));
                foreach (var attr in attributes)
                {
                    // The reverse map lets a later save that changes an attribute without giving
                    // its ItemId still find the item.
                    context.ItemIdByAttributeId[attr.Id] = id;
                }
                var newValues = String.Join("; ", context.ItemAttributes[id].Values.ToArray());
                // The first five items get a line each, the sixth adds "...", and any further
                // items add nothing. All of them are still recorded in the context.
                if (++index <= 5)
                {
                    detailLines.Add(String.Format(Resources.History_ItemCreated, AuditTrailHelpers.Format("{0}", context.ItemNames[item.Id]), newValues));
                }
                else if (index == 6)
                {
                    detailLines.Add("...");
                }
            }
            return justAdded;
        }

        /// <summary>
        /// Adds no lines. It only stores the names of created files by id, skipping empty names, so
        /// that unnamed items can borrow them.
        /// </summary>
        private static void CreateFilesAddedLines(AuditTrailDetailsContext context, List<string> detailLines, SaveDraft saveDraft)
        {
            if (saveDraft.FilesCreated == null || saveDraft.FilesCreated.Count == 0)
            {
                return;
            }
            foreach (var item in saveDraft.FilesCreated)
            {
                if (!String.IsNullOrEmpty(item.Name))
                {
                    context.FileNames[item.Id] = item.Name;
                }
            }
        }

        /// <summary>
        /// Reports attribute changes on items that existed before this save. It snapshots the old
        /// joined values of every affected item, applies the updates and deletions to the context,
        /// then compares the joined values per item.
        /// </summary>
        private static void CreateItemsModifiedLines(AuditTrailDetailsContext context, List<string> detailLines, SaveDraft saveDraft, HashSet<Guid> itemsJustAdded)
        {
            if ((saveDraft.Attributes == null || saveDraft.Attributes.Count == 0)
                && (saveDraft.AttributesDeleted == null || saveDraft.AttributesDeleted.Count == 0))
            {
                // With no updated and no deleted attributes there is nothing to compare.
                return;
            }
            var affectedItemIds = new List<Guid>();
            if (saveDraft.Attributes != null)
            {
                foreach (var item in saveDraft.Attributes)
                {
                    if (Guid.Empty != item.ItemId)
                    {
                        // An attribute that names its item refreshes the reverse map, which also
                        // covers attributes moving to another item.
                        context.ItemIdByAttributeId[item.Id] = item.ItemId;
                        affectedItemIds.Add(item.ItemId);
                    }
                    else
                    {
                        if (context.ItemIdByAttributeId.ContainsKey(item.Id))
                        {
                            // An attribute without an ItemId is tied to its item through the
                            // reverse map. Attributes never seen before are ignored.
                            affectedItemIds.Add(context.ItemIdByAttributeId[item.Id]);
                        }
                    }
                }
            }
            if (saveDraft.AttributesDeleted != null)
            {
                // Deleted attribute ids are resolved the same way, and unknown ids are skipped.
                affectedItemIds.AddRange(saveDraft.AttributesDeleted.Where(id => context.ItemIdByAttributeId.ContainsKey(id)).Select(id => context.ItemIdByAttributeId[id]));
            }
            // Distinct keeps an item that has several changed attributes to one comparison.
            var changedItems = affectedItemIds.Distinct().ToList();
            var oldValues = new Dictionary<Guid, string>();
            foreach (var item in changedItems)
            {
                // Old values are taken before any update below, so the comparison sees the state
                // before this save.
                oldValues[item] = string.Join("; ", context.ItemAttributes[item].Values.ToArray());
            }
            foreach (var item in saveDraft.Attributes ?? new SaveDraft.Attribute[] { })
            {
                if (context.ItemIdByAttributeId.ContainsKey(item.Id))
                {
                    var itemId = context.ItemIdByAttributeId[item.Id];
                    var val = PrepareAttributeValue(context, item.Val);
                    // The prepared value replaces or adds the entry for this attribute under its
                    // item.
                    context.ItemAttributes[itemId][item.Id] = val;
                }
            }
            foreach (var id in saveDraft.AttributesDeleted ?? new Guid[] { })
            {
                if (context.ItemIdByAttributeId.ContainsKey(id))
                {
                    var itemId = context.ItemIdByAttributeId[id];
                    // A deleted attribute keeps its slot with an empty value. For example, values
                    // "Red" and "10" with the second deleted join as "Red; " rather than "Red".
                    context.ItemAttributes[itemId][id] = "";
                }
            }
            int index = 0;
            foreach (var itemId in changedItems)
            {
                // Items created in this same save were already printed as new, so they are skipped
                // here.
                if (itemsJustAdded == null || !itemsJustAdded.Contains(itemId))
                {
                    var itemName = AuditTrailHelpers.Format(Resources.Item_Changed, context.ItemNames[itemId]);
                    var newValue = string.Join("; ", context.ItemAttributes[itemId].Values.ToArray());
                    CheckPropertyChange(detailLines, itemName, newValue, oldValues[itemId], escapeHtml: false);
                    // The counter advances for each compared item, even when nothing changed. On
                    // the sixth compared item "..." is appended and the loop stops.
                    if(index++ >= 5)
                    {
                        detailLines.Add("...");
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Shows values that parse as timestamps through the context's date formatting, and passes
        /// other text through the helper, or as is when escapeHtml is false.
        /// </summary>
        private static string PrepareAttributeValue(AuditTrailDetailsContext context, string val, bool escapeHtml = true)
        {
            DateTime time;
            // Three exact patterns are accepted: milliseconds, seven fractional digits, or whole
            // seconds, each with an optional zone suffix. Parsing uses the invariant culture, and
            // AssumeUniversal treats values without a zone as UTC.
            if (DateTime.TryParseExact(val,
                        new[] { "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffK", "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffffK", "yyyy'-'MM'-'dd'T'HH':'mm':'ssK" },
                        System.Globalization.CultureInfo.InvariantCulture,
                        System.Globalization.DateTimeStyles.AssumeUniversal,
                        out time))
            {
                return time.ToAuditDetailsString(context);
            }
            else
            {
                if (escapeHtml)
                {
                    return AuditTrailHelpers.Format("{0}", val);
                }
                else
                {
                    return val;
                }
            }
        }

        /// <summary>
        /// Stores the name and parent of each created folder and lists their paths on one line.
        /// Folders with empty names are skipped and get no path.
        /// </summary>
        private static void CreateFoldersAddedLine(AuditTrailDetailsContext context, List<string> detailLines, ICollection<SaveDraft.CreatedFolder> foldersAdded)
        {
            if (foldersAdded == null || !foldersAdded.Any())
            {
                return;
            }
            var folderPaths = new List<string>();
            foreach (var item in foldersAdded)
            {
                if (!String.IsNullOrEmpty(item.Name))
                {
                    context.FolderNames[item.Id] = item.Name;
                    if (item.ParentId != null)
                    {
                        context.FolderParents[item.Id] = item.ParentId.Value;
                    }
                    // Each path is built as soon as its folder is stored, so a parent listed later
                    // in the same save is not yet known and the child's path starts below it.
                    folderPaths.Add(CreateFolderPath(context, item.Id));
                }
            }
            // The line is added only if at least one folder had a name.
            if (folderPaths.Any())
            {
                detailLines.Add(AuditTrailHelpers.Format(Resources.History_FoldersCreated, string.Join(", ", folderPaths.ToArray())));
            }
        }

        /// <summary>
        /// Builds the path of each folder id from the names stored so far and joins the paths with
        /// commas.
        /// </summary>
        private static string GetFolderPaths(AuditTrailDetailsContext context, ICollection<Guid> folderIds)
        {
            return string.Join(", ", folderIds.Select(x => CreateFolderPath(context, x)));
        }

        /// <summary>
        /// Walks from the folder up through FolderParents, putting each name in front. For example,
        /// "A" with no parent and "B" under "A" give "A/B" for "B". The walk stops at an empty id
        /// or at an id with no stored name, and parents must not form a cycle, or it never ends.
        /// </summary>
        private static string CreateFolderPath(AuditTrailDetailsContext context, Guid folderGuid)
        {
            var currGuid = folderGuid;
            var pathParts = new LinkedList<string>();
            while (Guid.Empty != currGuid && context.FolderNames.ContainsKey(currGuid))
            {
                pathParts.AddFirst(context.FolderNames[currGuid]);
                currGuid = context.FolderParents.ContainsKey(currGuid) ? context.FolderParents[currGuid] : Guid.Empty;
            }
            return string.Join("/", pathParts.ToArray());
        }

        /// <summary>
        /// RFI version of the draft builder. The first save in a run describes the draft, and later
        /// saves diff against context.LastSavedRFIState, context.LastSavedRFIQuestion and
        /// context.PackageProperties, updating each for the next save.
        /// </summary>
        private static string CreateSaveDraftDetails(SaveRFIDraft saveDraft, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();
            if (context.LastSavedRFIState == null)
            {
                // A new draft, or one with no template id, gets the plain new-draft text whatever
                // its template type.
                if (saveDraft.TemplateType == SaveDraft.UsedTemplateType.New || saveDraft.TemplateId == null)
                {
                    detailLines.Add(Resources.History_NewDraft);
                }
                else
                {
                    // Only Template and BaseTemplate get the from-template text. Every other type
                    // with a template id, NewPackageVersion included, gets the forwarded text.
                    string operationName = Resources.History_NewDraftForwarded;
                    if (saveDraft.TemplateType == SaveDraft.UsedTemplateType.Template || saveDraft.TemplateType == SaveDraft.UsedTemplateType.BaseTemplate)
                    {
                        operationName = Resources.History_NewDraftFromTemplate;
                    }
                    detailLines.Add(AuditTrailHelpers.Format(operationName, saveDraft.TemplateSubject, saveDraft.TemplateCode));
                }

                if (saveDraft.RecipientsCreated != null && saveDraft.RecipientsCreated.Count > 0)
                {
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_RecipientsAdded, GetRecipientNames(saveDraft.RecipientsCreated)));
                }

                if (saveDraft.AttachementsCreated != null && saveDraft.AttachementsCreated.Count > 0)
                {
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_AttachmentsCreated, String.Join(", ", saveDraft.AttachementsCreated.Select(a => a.Name))));
                }

                if (saveDraft.Package != null && !string.IsNullOrWhiteSpace(saveDraft.Package.Name))
                {
                    detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Subject, saveDraft.Package.Name));
                }

                // Question details are shown only when exactly one question is created, and that
                // question becomes the baseline for later question edits.
                if (saveDraft.QuestionsCreated != null && 1 == saveDraft.QuestionsCreated.Count)
                {
                    context.LastSavedRFIQuestion = saveDraft.QuestionsCreated.First();
                    if (!string.IsNullOrWhiteSpace(context.LastSavedRFIQuestion.Text))
                    {
                        detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Question, context.LastSavedRFIQuestion.Text));
                    }

                    if (!string.IsNullOrWhiteSpace(context.LastSavedRFIQuestion.FoundBy) && null != context.LastSavedRFIQuestion.FoundDate)
                    {
                        detailLines.Add(string.Format(Resources.History_IdentifiedBy_On,
                            AuditTrailHelpers.Format("{0}", context.LastSavedRFIQuestion.FoundBy),
                            context.LastSavedRFIQuestion.FoundDate.Value.ToAuditDetailsString(context, true)));
                    }

                    var priority = GetPriorityLabel(context.LastSavedRFIQuestion.Priority);
                    if (null != priority)
                    {
                        detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Priority, priority));
                    }
                }

                if (saveDraft.Package != null && !string.IsNullOrWhiteSpace(saveDraft.Package.ClassificationLabel))
                {
                    detailLines.Add(AuditTrailHelpers.Format("{0}: {1}", Resources.Prop_Classification, saveDraft.Package.ClassificationLabel));
                }

                if (saveDraft.Package != null && saveDraft.Package.Properties != null && saveDraft.Package.Properties.Any())
                {
                    // On the first save context.PackageProperties has no stored values yet, so
                    // every property prints in full and is stored for later comparisons.
                    CheckPackagePropertiesChanges(detailLines, saveDraft.Package.Properties, context.PackageProperties, context.EBStorageSettings);
                }
            }
            else
            {
                if (saveDraft.Package != null)
                {
                    // LastSavedRFIState is only ever set from a save with a package, so its
                    // package is the one from the last save that had a package.
                    CheckPropertyChange(detailLines, Resources.Prop_Subject, saveDraft.Package.Name, context.LastSavedRFIState.Package.Name);
                    CheckPropertyChange(detailLines, Resources.Prop_Code, saveDraft.Package.Code, context.LastSavedRFIState.Package.Code);
                    CheckPropertyChange(detailLines, Resources.Prop_Comments, saveDraft.Package.Comment, context.LastSavedRFIState.Package.Comment);
                    CheckPropertyChange(detailLines, Resources.Prop_Classification, saveDraft.Package.ClassificationLabel, context.LastSavedRFIState.Package.ClassificationLabel);

                    CheckAcknowledgeDueChange(context, detailLines, saveDraft.Package, context.LastSavedRFIState.Package);
                    CheckResponseDueChange(context, detailLines, saveDraft.Package, context.LastSavedRFIState.Package);
                }
                if (saveDraft.RecipientsCreated != null && saveDraft.RecipientsCreated.Count > 0)
                {
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_RecipientsAdded, GetRecipientNames(saveDraft.RecipientsCreated)));
                }
                if (saveDraft.RecipientsUpdated != null && saveDraft.RecipientsUpdated.Count > 0)
                {
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_RecipientsUpdated, GetRecipientNames(saveDraft.RecipientsUpdated.Select(r => r.Id), context)));
                }
                if (saveDraft.RecipientsDeleted != null && saveDraft.RecipientsDeleted.Count > 0)
                {
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_RecipientsRemoved, GetRecipientNames(saveDraft.RecipientsDeleted, context)));
                }

                if (saveDraft.AttachementsCreated != null && saveDraft.AttachementsCreated.Count > 0)
                {
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_AttachmentsCreated, String.Join(", ", saveDraft.AttachementsCreated.Select(a => a.Name))));
                }

                if (saveDraft.AttachementsDeleted != null && saveDraft.AttachementsDeleted.Count > 0)
                {
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_AttachmentsDeleted, string.Format(Resources.History_0_Files, saveDraft.AttachementsDeleted.Count)));
                }
                // Question edits are compared only when exactly one question is updated and an
                // earlier question is known. Other cases add no question lines and keep the old
                // baseline.
                if (saveDraft.QuestionsUpdated != null && 1 == saveDraft.QuestionsUpdated.Count && context.LastSavedRFIQuestion != null)
                {
                    var newQuestion = saveDraft.QuestionsUpdated.First();
                    CheckPropertyChange(detailLines, Resources.Prop_Question, newQuestion.Text, context.LastSavedRFIQuestion.Text);
                    CheckPropertyChange(detailLines, Resources.Prop_Issue_Found_By, newQuestion.FoundBy, context.LastSavedRFIQuestion.FoundBy);

                    var oldDate = context.LastSavedRFIQuestion.FoundDate != null ? context.LastSavedRFIQuestion.FoundDate.Value.ToAuditDetailsString(context, true) : "";
                    var newDate = newQuestion.FoundDate != null ? newQuestion.FoundDate.Value.ToAuditDetailsString(context, true) : "";
                    // Dates are formatted first, with a missing date as empty text, so clearing or
                    // setting a date shows as a change between empty text and a date.
                    CheckPropertyChange(detailLines, Resources.Prop_Date_Found, newDate, oldDate, escapeHtml: false);
                    CheckPropertyChange(detailLines, Resources.Prop_Priority, GetPriorityLabel(newQuestion.Priority), GetPriorityLabel(context.LastSavedRFIQuestion.Priority));

                    // The updated question replaces the baseline so the next save compares against
                    // it.
                    context.LastSavedRFIQuestion = newQuestion; // store last state
                }

                if (saveDraft.Package != null && saveDraft.Package.Properties != null && saveDraft.Package.Properties.Any())
                {
                    CheckPackagePropertiesChanges(detailLines, saveDraft.Package.Properties, context.PackageProperties, context.EBStorageSettings);
                }
            }
            if (saveDraft.Package != null)
            {
                // As for transmittals, the baseline moves only for saves that carry a package.
                context.LastSavedRFIState = saveDraft;
            }
            if (saveDraft.RecipientsCreated != null)
            {
                foreach (var item in saveDraft.RecipientsCreated)
                {
                    context.RecipientNames[item.Id] = item.Recipient.Email;
                }
            }
            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Maps a priority to its label. Unlisted values give null, which callers treat as no
        /// priority.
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
        /// Compares the acknowledgement due settings as a whole (type, date and days after issue)
        /// and writes one change line with both sides rendered by CreateDateValue. The reminder
        /// count is compared on its own.
        /// </summary>
        private static void CheckAcknowledgeDueChange(AuditTrailDetailsContext context, List<string> detailLines, OutgoingPackageDraft newValues, OutgoingPackageDraft oldValues)
        {
            // The rendered texts are compared again inside CheckPropertyChange, so a field change
            // that renders the same text, such as a new date while the relative type is active,
            // adds no line.
            if (!(newValues.AcknowledgeDueActiveType == oldValues.AcknowledgeDueActiveType
                && newValues.AcknowledgeDueDate == oldValues.AcknowledgeDueDate
                && newValues.AcknowledgeDueDaysAfterIssue == oldValues.AcknowledgeDueDaysAfterIssue))
            {
                CheckPropertyChange(detailLines, Resources.Label_Ack_Due_Date,
                    CreateDateValue(context, Resources.Label_0_Days_After_Issue,
                        newValues.AcknowledgeDueActiveType, newValues.AcknowledgeDueDate,
                        newValues.AcknowledgeDueDaysAfterIssue),
                    CreateDateValue(context, Resources.Label_0_Days_After_Issue,
                        oldValues.AcknowledgeDueActiveType, oldValues.AcknowledgeDueDate,
                        oldValues.AcknowledgeDueDaysAfterIssue),
                    escapeHtml: false);
            }
            if (newValues.AcknowledgeDueReminderDaysCount != oldValues.AcknowledgeDueReminderDaysCount)
            {
                // Reminder counts are shown through the days-before-due text, for example 3
                // becomes that text with "3".
                CheckPropertyChange(detailLines, Resources.Label_Ack_Reminder,
                    AuditTrailHelpers.Format(Resources.Label_0_Days_Before_Due, newValues.AcknowledgeDueReminderDaysCount.ToString()),
                    AuditTrailHelpers.Format(Resources.Label_0_Days_Before_Due, oldValues.AcknowledgeDueReminderDaysCount.ToString()));
            }
        }

        /// <summary>
        /// The issue date is always rendered as an absolute date, so the empty days text passed
        /// here is never used.
        /// </summary>
        private static void CheckIssueDateChange(AuditTrailDetailsContext context, List<string> detailLines, OutgoingPackageDraft newValues, OutgoingPackageDraft oldValues)
        {
            if (newValues.IssueDueDate != oldValues.IssueDueDate)
            {
                CheckPropertyChange(detailLines, Resources.Label_Issue_Date,
                    CreateDateValue(context, "",
                        ActiveDueDateType.AbsoluteDate, newValues.IssueDueDate, null),
                    CreateDateValue(context, "",
                        ActiveDueDateType.AbsoluteDate, oldValues.IssueDueDate, null),
                    escapeHtml: false);
            }
            if (newValues.IssueDueReminderDaysCount != oldValues.IssueDueReminderDaysCount)
            {
                CheckPropertyChange(detailLines, Resources.Label_Issue_Reminder,
                    AuditTrailHelpers.Format(Resources.Label_0_Days_Before_Due, newValues.IssueDueReminderDaysCount.ToString()),
                    AuditTrailHelpers.Format(Resources.Label_0_Days_Before_Due, oldValues.IssueDueReminderDaysCount.ToString()),
                    escapeHtml: false);
            }
        }

        /// <summary>
        /// Same comparison as for acknowledgements, applied to the response due settings and
        /// reminder count.
        /// </summary>
        private static void CheckResponseDueChange(AuditTrailDetailsContext context, List<string> detailLines, OutgoingPackageDraft newValues, OutgoingPackageDraft oldValues)
        {
            if (!(newValues.ResponseDueActiveType == oldValues.ResponseDueActiveType
                && newValues.ResponseDueDate == oldValues.ResponseDueDate
                && newValues.ResponseDueDaysAfterIssue == oldValues.ResponseDueDaysAfterIssue))
            {
                CheckPropertyChange(detailLines, Resources.Label_Response_Due_Date,
                    CreateDateValue(context, Resources.Label_0_Days_After_Issue,
                        newValues.ResponseDueActiveType, newValues.ResponseDueDate,
                        newValues.ResponseDueDaysAfterIssue),
                    CreateDateValue(context, Resources.Label_0_Days_After_Issue,
                        oldValues.ResponseDueActiveType, oldValues.ResponseDueDate,
                        oldValues.ResponseDueDaysAfterIssue),
                    escapeHtml: false);
            }
            if (newValues.ResponseDueReminderDaysCount != oldValues.ResponseDueReminderDaysCount)
            {
                CheckPropertyChange(detailLines, Resources.Label_Response_Reminder,
                    AuditTrailHelpers.Format(Resources.Label_0_Days_Before_Due, newValues.ResponseDueReminderDaysCount.ToString()),
                    AuditTrailHelpers.Format(Resources.Label_0_Days_Before_Due, oldValues.ResponseDueReminderDaysCount.ToString()));
            }
        }

        /// <summary>
        /// Renders a due setting as an absolute date or as the days-after-issue text. For example,
        /// a relative type with daysAfterIssue 5 gives the formatted text with "5". A missing type,
        /// or a missing value for the chosen type, gives "?".
        /// </summary>
        private static string CreateDateValue(AuditTrailDetailsContext context, string daysBeforeText, ActiveDueDateType? dueDateType, DateTime? dueDate, int? daysAfterIssue)
        {
            if (dueDateType == null)
            {
                return "?";
            }

            bool isAbsoluteType = dueDateType.Value == ActiveDueDateType.AbsoluteDate;
            if (isAbsoluteType == true && dueDate == null)
            {
                return "?";
            }
            if (isAbsoluteType == false && daysAfterIssue == null)
            {
                return "?";
            }

            if (isAbsoluteType)
            {
                return dueDate.Value.ToAuditDetailsString(context);
            }
            return AuditTrailHelpers.Format(daysBeforeText, daysAfterIssue.Value.ToString());
        }

        /// <summary>
        /// Adds a change line only when the texts differ by ordinal string equality, so null and
        /// empty text count as different. escapeHtml chooses AuditTrailHelpers.Format when true and
        /// String.Format when false. Callers pass false for values that are already formatted
        /// dates.
        /// </summary>
        private static void CheckPropertyChange(List<string> detailLines, string propertyName, string newValue, string oldValue, bool escapeHtml = true)
        {
            if (newValue != oldValue)
            {
                if (escapeHtml)
                {
                    detailLines.Add(AuditTrailHelpers.Format(Resources.History_PropertyChange, propertyName, newValue, oldValue));
                }
                else
                {
                    detailLines.Add(String.Format(Resources.History_PropertyChange, propertyName, newValue, oldValue));
                }
            }
        }

        /// <summary>
        /// Resolves recipient ids through context.RecipientNames. Unknown ids are counted, not
        /// listed. For example, three ids with two known give the two emails followed by the
        /// unknown-recipients text formatted with "1".
        /// </summary>
        private static string GetRecipientNames(IEnumerable<Guid> recipientIds, AuditTrailDetailsContext context)
        {
            var recipientNames = new List<string>();
            int unknownCount = 0;
            foreach (var id in recipientIds)
            {
                if (context.RecipientNames.ContainsKey(id))
                {
                    recipientNames.Add(context.RecipientNames[id]);
                }
                else
                {
                    unknownCount++;
                }
            }
            if (unknownCount > 0)
            {
                recipientNames.Add(AuditTrailHelpers.Format(Resources.History_UnknownRecipients, unknownCount.ToString()));
            }
            return string.Join(", ", recipientNames.ToArray());
        }

        /// <summary>
        /// Lists each recipient's email, followed in parentheses by its advisory recipients' emails
        /// and by its comment when these are present.
        /// </summary>
        private static string GetRecipientNames(IEnumerable<OutgoingPackageRecipient> collection)
        {
            return string.Join(", ", collection.Select(r =>
            {
                var result = r.Recipient.Email;
                if (r.AdvisoryRecipients != null && r.AdvisoryRecipients.Any())
                {
                    result += string.Format(" ({0}: {1})", Resources.Prop_AdditionalReviewers, string.Join(", ", r.AdvisoryRecipients.Select(x => x.Email).ToArray()));
                }
                if (r.Comment.HasValue())
                {
                    result += string.Format(" ({0}: {1})", Resources.Prop_Comments, r.Comment);
                }
                return result;
            }));
        }

        /// <summary>
        /// Entry point. Builds history rows from the records using a new context holding the given
        /// storage settings and export flag, and returns them newest first.
        /// </summary>
        public static IEnumerable<AuditTrailRecord> CreateModel(IEnumerable<GetAuditResponse.AuditRecord> auditTrailRows, bool isExporting, IDictionary<Guid,EBStorageSettings> ebSettings)
        {
            var context = new AuditTrailDetailsContext() { EBStorageSettings = ebSettings };
            context.IsExporting = isExporting;
            // Records are processed oldest first so that each builder sees the names and saved
            // states from earlier records. Dropped records are then filtered out, and the rows are
            // sorted by TimeSortKey in descending order. ToList runs the whole pipeline once, so
            // the context is changed exactly once per record.
            var rows = auditTrailRows.OrderBy(a => a.Time).Select(a => CreateAuditTrailRow(a, context)).Where(@record => null != @record).OrderByDescending(a => a.TimeSortKey).ToList();
            return rows;
        }
    }
}
