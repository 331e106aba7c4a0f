/*
 * Turns raw audit records of packages and RFIs into localized history records, each holding a user
 * name, time, operation and multi-line details text. CreateModel sorts the records oldest first
 * and passes each through CreateAuditTrailRow, which calls CreateAuditTrailDetails to deserialize
 * the operation data and dispatch on its runtime type to one of the Create…Details builders. Every
 * builder shares one AuditTrailDetailsContext that carries state from record to record: the last
 * saved drafts, item, file, folder and recipient names, item attributes and an open issue record.
 * Because later records are shown as differences against that state, the records must be processed
 * in time order.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;

using Bentley.Bts.Utilities;
using Bentley.Deliverables.Gateway.TransmittalTypes;

using BRIRIBEX.Model.Enum;
using static BTSTypes.Operations;

namespace Bentley.Deliverables.Gateway.Helpers
{
    /// <summary>
    /// Holds no state of its own; everything that must survive from one audit record to the next
    /// lives in the AuditTrailDetailsContext that CreateModel creates and passes down.
    /// </summary>
    public static class AuditTrailCollector
    {
        /// <summary>
        /// Caps how many per-item lines one save produces. The created and new-version builders
        /// write this many lines and then a single "..." line. The modified-items builder stops
        /// after one more comparison than this.
        /// </summary>
        private const int MAX_ITEMS_CHANGES = 5;

        /// <summary>
        /// Maps an operation type to its localized display name. Several related operations share
        /// one resource string. Any type without a case falls back to the enum member's name.
        /// </summary>
        internal static string GetOperationName(AuditOperationType auditOperationType)
        {
            switch (auditOperationType)
            {
                // Draft operations
                case AuditOperationType.SaveDraft:
                    return Properties.Resources.Operation_SaveDraft;

                case AuditOperationType.CreateDraft:
                    return Properties.Resources.Operation_CreateDraft;

                case AuditOperationType.SaveRfiDraft:
                    return Properties.Resources.Operation_SaveRfiDraft;

                case AuditOperationType.CreateRfiDraft:
                    return Properties.Resources.Operation_CreateRfiDraft;

                case AuditOperationType.DeleteDraft:
                    return Properties.Resources.Operation_DeleteDraft;

                case AuditOperationType.SendForReview:
                    return Properties.Resources.Operation_SendForReview;

                case AuditOperationType.RejectReview:
                    return Properties.Resources.Operation_RejectReview;

                case AuditOperationType.SubmitCoverLetter:
                    return Properties.Resources.Operation_SubmitCoverLetter;

                case AuditOperationType.SubmitCompressedContent:
                    return Properties.Resources.Operation_SubmitCompressedContent;



                // Package issue operations
                case AuditOperationType.ChangeIssueStatus:
                    return Properties.Resources.Operation_ChangeIssueStatus;

                case AuditOperationType.StartIssue:
                    return Properties.Resources.Operation_StartIssue;

                case AuditOperationType.CancellingIssue:
                    return Properties.Resources.Operation_CancellingIssue;

                case AuditOperationType.CanceledIssue:
                    return Properties.Resources.Operation_CanceledIssue;

                case AuditOperationType.CancelIssueFailed:
                    return Properties.Resources.Operation_CancelIssueFailed;

                case AuditOperationType.DraftToIssuedPackage:
                    return Properties.Resources.Operation_DraftToIssuedPackage;

                case AuditOperationType.SendPackage:
                    return Properties.Resources.Operation_SendPackage;

                // Both acknowledgement operations are shown under the same operation name.
                case AuditOperationType.ReceivePackageAcknowledge:
                case AuditOperationType.RecipientAcknowledgedPackageBatch:
                    return Properties.Resources.Operation_ReceivePackageAcknowledge;

                case AuditOperationType.ReceiveIncomingPackage:
                    return Properties.Resources.Operation_ReceiveIncomingPackage;

                case AuditOperationType.RejectPackage:
                    return Properties.Resources.Operation_RejectPackage;

                case AuditOperationType.RecallPackage:
                    return Properties.Resources.Operation_RecallPackage;

                case AuditOperationType.AddAdditionalReviewers:
                    return Properties.Resources.Operation_AddAdditionalReviewers;

                case AuditOperationType.AddAnswerAdvisors:
                    return Properties.Resources.Operation_AddAnswerAdvisors;

                case AuditOperationType.RemoveAdditionalReviewers:
                    return Properties.Resources.Operation_RemoveAdditionalReviewers;

                case AuditOperationType.RemoveAnswerAdvisors:
                    return Properties.Resources.Operation_RemoveAnswerAdvisors;

                case AuditOperationType.ForwardRfi:
                    return Properties.Resources.Operation_ForwardRfi;

                case AuditOperationType.ForwardPackage:
                    return Properties.Resources.Package_Forwarded;

                case AuditOperationType.AnswerRfiQuestion:
                    return Properties.Resources.Operation_AnswerRfiQuestion;

                case AuditOperationType.AdvisoryAnswer:
                    return Properties.Resources.Operation_AdvisoryAnswer;

                case AuditOperationType.AcceptRfiAnswer:
                    return Properties.Resources.Operation_AcceptRfiAnswer;

                case AuditOperationType.RejectRfiAnswer:
                    return Properties.Resources.Operation_RejectRfiAnswer;

                case AuditOperationType.SavedRfiAnswer:
                    return Properties.Resources.Operation_SavedRfiAnswer;

                case AuditOperationType.Respond:
                    return Properties.Resources.Operation_Respond;

                case AuditOperationType.AdditionalReviewerRespond:
                    return Properties.Resources.Operation_AdditionalReviewerRespond;

                case AuditOperationType.FinalResponse:
                    return Properties.Resources.Operation_FinalResponse;

                case AuditOperationType.SaveResponse:
                    return Properties.Resources.Operation_SaveResponse;

                case AuditOperationType.Archive:
                    return Properties.Resources.Operation_Archive;

                case AuditOperationType.Unarchive:
                    return Properties.Resources.Operation_Unarchive;

                case AuditOperationType.UnlockResponse:
                    return Properties.Resources.Operation_UnlockResponse;

                case AuditOperationType.DownloadResponse:
                    return Properties.Resources.Operation_DownloadResponse;

                case AuditOperationType.DownloadContents:
                    return Properties.Resources.Operation_DownloadContents;

                case AuditOperationType.DownloadRFIQuestionFile:
                    return Properties.Resources.Operation_DownloadRFIQuestionFile;

                case AuditOperationType.DownloadRFIAnswerFile:
                    return Properties.Resources.Operation_DownloadRFIAnswerFile;

                case AuditOperationType.ImportContents:
                    return Properties.Resources.Operation_ImportContents;

                case AuditOperationType.ImportResponses:
                    return Properties.Resources.Operation_ImportResponses;

                case AuditOperationType.InviteDeletedBySender:
                    return Properties.Resources.Operation_Invite_Deleted;

                case AuditOperationType.InviteRejectedByRecipient:
                    return Properties.Resources.Operation_Invite_Rejected;

                case AuditOperationType.NewInviteSentToRecipient:
                    return Properties.Resources.Operation_New_Invite_Sent;

                case AuditOperationType.InviteAcceptedByRecipient:
                    return Properties.Resources.Operation_Invite_Accepted;

                // A single delegate response and a batch delegate response share one label.
                case AuditOperationType.DelegateRespond:
                case AuditOperationType.DelegateBatchResponded:
                    return Properties.Resources.DelegateResponded;

                case AuditOperationType.RecipientDelegated:
                    return Properties.Resources.Operation_Package_Delegated;

                case AuditOperationType.AcceptRfiAnswerReview:
                    return Properties.Resources.DraftResponseReviewApproved;
                case AuditOperationType.RejectRfiAnswerReview:
                    return Properties.Resources.DraftResponseReviewRejected;
                case AuditOperationType.RequestRfiAnswerReview:
                    return Properties.Resources.DraftResponseSentForApproval;
                case AuditOperationType.CancelRfiAnswerReview:
                    return Properties.Resources.DraftResponseReviewCancelled;

                case AuditOperationType.SendLinkViaEmail:
                    return Properties.Resources.Operation_SendLinkViaEmail;

                // Keeps new or unlisted operation types displayable by showing the raw enum member
                // name instead of throwing.
                default:
                    return auditOperationType.ToString();
            }
        }


        /// <summary>
        /// Builds one history record from an audit record, or returns null when the record must not
        /// appear on its own. That happens when it was merged into a running issue record, when it
        /// is an Invite_Sent record, or when it closes or updates the open issue. The details text
        /// is built before any of these checks.
        /// </summary>
        internal static AuditTrailRecord CreateAuditTrailRow(GetAuditResponse.AuditRecord row, AuditTrailDetailsContext context)
        {
            object details;
            // Details are built first, even for rows that are later dropped. The builders update
            // shared context, such as the last saved draft, item names and recipient names, and
            // skipping them would break the diffs for later records.
            var detailLines = CreateAuditTrailDetails(row, context, out details);

            // message representing the operation in history
            string userName;

            // A StartIssue record stays in context.CurrentIssueOperation until an ending record
            // arrives. Issue-related records in between are folded into that record instead of
            // producing their own rows.
            if (context.CurrentIssueOperation != null)
            {
                // operations belonging to a running issue are merged into the issue record
                switch (row.OperationType)
                {
                    case AuditOperationType.SubmitCoverLetter:
                    case AuditOperationType.SubmitCompressedContent:
                    case AuditOperationType.CanceledIssue:
                    case AuditOperationType.CancelIssueFailed:
                    case AuditOperationType.DraftToIssuedPackage:
                    case AuditOperationType.SendPackage:
                        // Appends this row's details to the issue record, separated by a new line.
                        // Empty details are skipped so no blank lines appear. For example, a cover
                        // letter submit followed by a send adds two lines under the one issue
                        // record.
                        if (!string.IsNullOrEmpty(detailLines))
                        {
                            if (string.IsNullOrEmpty(context.CurrentIssueOperation.Details))
                            {
                                context.CurrentIssueOperation.Details = detailLines;
                            }
                            else
                            {
                                context.CurrentIssueOperation.Details += "{0}{1}".Format(Environment.NewLine, detailLines);
                            }
                        }
                        break;
                }

                // Decides which issue-related rows are swallowed and which of them close the open
                // issue. Any row type not listed here falls through and is shown normally, even
                // while an issue is open.
                switch (row.OperationType)
                {
                    // A cancel replaces everything appended so far with the cancelled message and
                    // closes the issue. Later SubmitCoverLetter or SendPackage rows are then shown
                    // as rows of their own.
                    case AuditOperationType.CanceledIssue:
                        context.CurrentIssueOperation.Details = Properties.Resources.Operation_CanceledIssue;
                        context.CurrentIssueOperation = null;
                        return null;
                    case AuditOperationType.CancelIssueFailed:
                        context.CurrentIssueOperation.Details = Properties.Resources.Operation_CancelIssueFailed;
                        context.CurrentIssueOperation = null;
                        return null;
                    case AuditOperationType.ChangeIssueStatus:
                        // Only a PackageIssue payload can change the issue record here. For
                        // Issued, the record's action is renamed to the issue operation. Any other
                        // status, or a different payload type, just closes the issue.
                        if (details is BRIRIBEX.Audit.PackageIssue packageIssue)
                        {
                            // NotIssued marks the issue record as cancelled but returns before
                            // CurrentIssueOperation is cleared, so the issue stays open and later
                            // issue rows are still merged into it.
                            if (packageIssue.IssueStatus == IssueStatus.NotIssued)
                            {
                                context.CurrentIssueOperation.Details = Properties.Resources.Operation_CanceledIssue;
                                return null;
                            }
                            if (packageIssue.IssueStatus == IssueStatus.Issued)
                            {
                                context.CurrentIssueOperation.Action = Properties.Resources.Operation_Issue;
                            }
                        }
                        context.CurrentIssueOperation = null;
                        return null;
                    // These rows have already contributed their details in the first switch, or
                    // have nothing to add in the case of CancellingIssue, so they are hidden.
                    case AuditOperationType.SubmitCoverLetter:
                    case AuditOperationType.SubmitCompressedContent:
                    case AuditOperationType.CancellingIssue:
                    case AuditOperationType.DraftToIssuedPackage:
                    case AuditOperationType.SendPackage:
                        return null;
                }
            }

            // Invite_Sent rows are never shown, whether or not an issue is open.
            if (row.OperationType == AuditOperationType.Invite_Sent)
            {
                return null;
            }

            // update the System and Actor to historic display
            switch (row.UserInfo.UserType)
            {
                // User by default
                case UserType.Person:
                    // A person whose full name comes back as the literal "<system>" is shown by a
                    // name taken from the record's own payload instead; see
                    // GetRecipientNameFromDetails.
                    var newUserName = row.UserInfo.GetFullName();
                    userName = newUserName == "<system>" ? GetRecipientNameFromDetails(row) : newUserName;
                    break;
                case UserType.System:
                    userName = Properties.Resources.History_System;
                    break;
                default:
                    userName = string.Empty;
                    break;
            }

            // The record starts with the generic details text. Some operations adjust it below,
            // and the merging above may still change it later through CurrentIssueOperation.
            var history = new AuditTrailRecord(userName, row.Time, row.OperationType, detailLines);

            switch (row.OperationType)
            {
                // start new issue details
                case AuditOperationType.StartIssue:
                    // Opens a new issue group. Issue rows that follow are merged into this same
                    // record object, which is returned and displayed, so changes made to it later
                    // still show up in the output list.
                    context.CurrentIssueOperation = history;
                    history.Details = ""; // clear empty label shown in UI
                    break;
                case AuditOperationType.FinalResponse:
                    // Appends "+" to the string sort key so a final response sorts ahead of a
                    // record with the same key in the newest-first list that CreateModel builds.
                    history.TimeSortKey += "+";
                    break;
                case AuditOperationType.AddAnswerAdvisors:
                    if (details is BRIRIBEX.Audit.AddAnswerAdvisor addAdvisors && addAdvisors.Answer.IsConsolidatorAnswer)
                    {
                        history.Action = Properties.Resources.History_Responders_For_Consolidator;
                    }
                    break;
                case AuditOperationType.AddAdditionalReviewers:
                    // The consolidator label is used only when every package item is a
                    // consolidator response. All returns true for an empty list, so an empty
                    // PackageItems list also gets the consolidator label; a null list does not.
                    if (details is BRIRIBEX.Audit.AddAdditionalReviewers addReviewers && addReviewers.PackageItems != null && addReviewers.PackageItems.All(x => x.IsConsolidatorResponse))
                    {
                        history.Action = Properties.Resources.History_Reviewers_For_Consolidator;
                    }
                    break;
            }

            return history;
        }

        /// <summary>
        /// Deserializes the record's payload according to its data type and returns the details
        /// text. The payload is also returned through the out parameter so CreateAuditTrailRow can
        /// inspect it. The type tests run in order and the first match wins, so a derived payload
        /// type must be tested before any base type it derives from.
        /// </summary>
        internal static string CreateAuditTrailDetails(GetAuditResponse.AuditRecord row, AuditTrailDetailsContext context, out object details)
        {
            // If the payload matches none of the types below, including a null result, the method
            // falls through to an empty details string.
            details = BRIRIBEX.Audit.AuditDataDeserializer.Deserialize(row.OperationDataType, row.OperationData);

            if (details is BRIRIBEX.Audit.SaveDraft)
            {
                return CreateSaveDraftDetails(details as BRIRIBEX.Audit.SaveDraft, context);
            }
            else if (details is BRIRIBEX.Audit.SaveRFIDraft)
            {
                return CreateSaveDraftDetails(details as BRIRIBEX.Audit.SaveRFIDraft, context);
            }
            else if (details is BRIRIBEX.Audit.PackageForReview)
            {
                // The same PackageForReview payload serves two operations. Sending for review
                // names the reviewer; any other operation, such as a rejected review, shows the
                // review comment.
                if (row.OperationType == AuditOperationType.SendForReview)
                {
                    return Properties.Resources.Review_Sent_To
                        .Format(((BRIRIBEX.Audit.PackageForReview)details).SentForReviewTo.GetFullName());
                }
                else
                {
                    return Properties.Resources.Review_Comment
                        .Format(((BRIRIBEX.Audit.PackageForReview)details).ReviewComment);
                }
            }
            else if (details is BRIRIBEX.Audit.SendRFI)
            {
                return CreateSendPackageDetails(((BRIRIBEX.Audit.SendRFI)details).Success, ((BRIRIBEX.Audit.SendRFI)details).Recipients, context);
            }
            else if (details is BRIRIBEX.Audit.SendTransmittal)
            {
                return CreateSendPackageDetails(((BRIRIBEX.Audit.SendTransmittal)details).Success, ((BRIRIBEX.Audit.SendTransmittal)details).Recipients, context);
            }
            else if (details is BRIRIBEX.Audit.PackageIssue)
            {
                return CreatePackageIssueStatusDetails((BRIRIBEX.Audit.PackageIssue)details);
            }
            else if (details is BRIRIBEX.Audit.SubmitFile)
            {
                return CreateSubmitFileDetails((BRIRIBEX.Audit.SubmitFile)details);
            }
            else if (details is BRIRIBEX.Audit.RecipientAcknowledged)
            {
                var ack = (BRIRIBEX.Audit.RecipientAcknowledged)details;
                // An acknowledgement made on behalf of others lists only those users' emails and
                // skips the acknowledging recipient.
                if (ack.OnBehalfOf != null && ack.OnBehalfOf.Any())
                {
                    var onBehalfOfEmails = String.Join(", ", ack.OnBehalfOf.Select(x => x.Email));
                    return Properties.Resources.History_AcknowledgedOnBehalf.Format(onBehalfOfEmails);
                }

                // The row's user data wins over the payload, which is used only when the row's
                // values are null. For example, if the row has no email, the payload's
                // RecipientEmail is used.
                var recipient = new
                {
                    Email = row.UserInfo.Email ?? ack.RecipientEmail,
                    OrganizationName = row.UserInfo.Organization.Name ?? ack.RecipientOrgName
                };

                var text = Properties.Resources.History_RecipientAcknowledged.Format(recipient.Email);
                // The organization is appended in parentheses only when it has a value, which
                // avoids a trailing "()".
                if (recipient.OrganizationName.HasValue())
                {
                    text += $" ({recipient.OrganizationName})";
                }

                return text;
            }
            else if (details is BRIRIBEX.Audit.ReceiveTransmittal)
            {
                return CreateReceiveTransmittalDetails((BRIRIBEX.Audit.ReceiveTransmittal)details, context);
            }
            else if (details is BRIRIBEX.Audit.ReceiveRfi)
            {
                return CreateReceiveRfiDetails((BRIRIBEX.Audit.ReceiveRfi)details, context);
            }
            else if (details is BRIRIBEX.Audit.DraftToIssuedPackage)
            {
                // Nothing else to add for issued package, creation method and sender already visible.
                return "";
            }
            else if (details is BRIRIBEX.Audit.RejectPackage)
            {
                return CreateRejectPackageDetails(row.UserInfo, details as BRIRIBEX.Audit.RejectPackage);
            }
            else if (details is BRIRIBEX.Audit.RecallPackage)
            {
                return CreateRecallPackageDetails(details as BRIRIBEX.Audit.RecallPackage);
            }
            else if (details is BRIRIBEX.Audit.AddAdditionalReviewers)
            {
                return CreateAdditionalReviewerDetails(context, details as BRIRIBEX.Audit.AddAdditionalReviewers);
            }
            else if (details is BRIRIBEX.Audit.AddAnswerAdvisor)
            {
                return CreateAdditionalReviewerDetails(context, details as BRIRIBEX.Audit.AddAnswerAdvisor);
            }
            else if (details is BRIRIBEX.Audit.RemovePackageReviewers)
            {
                return CreateAdditionalReviewerDetails(details as BRIRIBEX.Audit.RemovePackageReviewers);
            }
            else if (details is BRIRIBEX.Audit.ForwardRFI)
            {
                return CreateForwardRFIDetails(details as BRIRIBEX.Audit.ForwardRFI, context);
            }
            else if (details is BRIRIBEX.Audit.ForwardPackage)
            {
                return CreateForwardPackageDetails(details as BRIRIBEX.Audit.ForwardPackage, context);
            }
            else if (details is BRIRIBEX.Audit.AnswerReviewResponse)
            {
                return CreateAnswerReviewDetails(details as BRIRIBEX.Audit.AnswerReviewResponse);
            }
            else if (details is BRIRIBEX.Audit.AnswerReviewRequest)
            {
                return CreateAnswerReviewRequestDetails(details as BRIRIBEX.Audit.AnswerReviewRequest);
            }
            else if (details is BRIRIBEX.Audit.AnswerReaction)
            {
                return CreateAnswerReactionDetails(details as BRIRIBEX.Audit.AnswerReaction, context);
            }
            else if (details is BRIRIBEX.Audit.Answer)
            {
                return CreateAnswerDetails(row.OperationType, details as BRIRIBEX.Audit.Answer, context);
            }
            else if (details is BRIRIBEX.Audit.Response)
            {
                // A Response payload is worded by operation: a saved response lists per-item
                // drafts, a delegate response names the delegate, and every other operation uses
                // the send wording.
                switch (row.OperationType)
                {
                    case AuditOperationType.SaveResponse:
                        return CreateSavedResponseDetails(row.UserInfo, details as BRIRIBEX.Audit.Response, context);
                    case AuditOperationType.DelegateRespond:
                        return CreateSendDelegateResponseDetails(row, details as BRIRIBEX.Audit.Response, context);
                    default: return CreateSendResponseDetails(row, details as BRIRIBEX.Audit.Response, context);
                }
            }
            else if (details is BRIRIBEX.Audit.FinalResponse)
            {
                return Properties.Resources.History_FinalResponseReceived;
            }
            else if (details is BRIRIBEX.Audit.ArchivePackage)
            {
                // One payload type covers both directions; IsArchived picks the archive or the
                // unarchive text.
                if (!((BRIRIBEX.Audit.ArchivePackage)details).IsArchived)
                {
                    return Properties.Resources.History_Unarchive;
                }
                else
                {
                    return Properties.Resources.History_Archive;
                }
            }
            else if (details is BRIRIBEX.Audit.UnlockResponse)
            {
                return CreateUnlockResponseDetails(details as BRIRIBEX.Audit.UnlockResponse, context);
            }
            else if (details is BRIRIBEX.Audit.DownloadRFIQuestionFile)
            {
                // The question-file type is tested before the general DownloadContent branch
                // below, which would otherwise match it and return an empty string.
                return CreateDownloadContentDetails(details as BRIRIBEX.Audit.DownloadContent, context, Properties.Resources.History_DownloadRFIQuestionFile);
            }
            else if (details is BRIRIBEX.Audit.DownloadRFIAnswerFile)
            {
                // DownloadRFIAnswerFile is passed where a DownloadContent is expected, so it must
                // stay ahead of the DownloadContent branch to get its file name and iteration
                // lines.
                return CreateDownloadAnswerAttachmentDetails(details as BRIRIBEX.Audit.DownloadRFIAnswerFile, context);
            }
            else if (details is BRIRIBEX.Audit.DownloadContent)
            {
                // Nothing else to add for package zip file download
                return "";
            }
            else if (details is BRIRIBEX.Audit.ImportContent)
            {
                return Properties.Resources.History_ImportContentsTo.Format(((BRIRIBEX.Audit.ImportContent)details).TargetPath);
            }
            else if (details is BRIRIBEX.Audit.ImportResponses)
            {
                return Properties.Resources.History_ImportResponsesTo.Format(((BRIRIBEX.Audit.ImportResponses)details).TargetPath);
            }
            else if (details is BRIRIBEX.Audit.InviteDeletedBySender)
            {
                return Properties.Resources.History_Invite_Deleted.Format(((BRIRIBEX.Audit.InviteDeletedBySender)details).RecipientEmail);
            }
            else if (details is BRIRIBEX.Audit.InviteRejectedByRecipient)
            {
                return Properties.Resources.History_Invite_Rejected;
            }
            else if (details is BRIRIBEX.Audit.NewInviteSentToRecipient)
            {
                return Properties.Resources.History_New_Invite_Sent.Format(((BRIRIBEX.Audit.NewInviteSentToRecipient)details).RecipientEmail);
            }
            else if (details is BRIRIBEX.Audit.InviteAcceptedByRecipient)
            {
                return Properties.Resources.History_Invite_Accepted;
            }
            else if (details is BRIRIBEX.Audit.RecipientDelegated)
            {
                var delegation = (BRIRIBEX.Audit.RecipientDelegated)details;
                return Properties.Resources.History_Delegate_Package.Format(delegation.DelegatedFrom.Email, delegation.DelegatedTo.Email);
            }
            else if (details is BRIRIBEX.Audit.ShareTransmittal)
            {
                return CreateShareTransmittalViaEmailDetails(details as BRIRIBEX.Audit.ShareTransmittal);
            }

            // Payload types that none of the branches above recognize produce no details rather
            // than an error.
            return "";
        }

        /// <summary>
        /// Lists every email the link was shared with on one line, followed by the comment on a
        /// second line only when one was entered.
        /// </summary>
        private static string CreateShareTransmittalViaEmailDetails(BRIRIBEX.Audit.ShareTransmittal sharedTransmittal)
        {
            var detailLines = new List<string>();

            detailLines.Add(Properties.Resources.History_SendLinkViaEmailRecipients.Format(string.Join(", ", sharedTransmittal.Users.Select(x => x.Email))));
            if (sharedTransmittal.Comment.HasValue())
            {
                detailLines.Add(Properties.Resources.History_SendLinkViaEmailComment.Format(sharedTransmittal.Comment));
            }

            return string.Join(Environment.NewLine, detailLines);
        }

        /// <summary>
        /// Reuses the generic download wording for the file name and adds the answer iteration when
        /// it is positive. Iteration 0 adds no line, so a first answer shows the file name alone.
        /// </summary>
        private static string CreateDownloadAnswerAttachmentDetails(BRIRIBEX.Audit.DownloadRFIAnswerFile answerFile, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();

            detailLines.Add(CreateDownloadContentDetails(answerFile, context, Properties.Resources.History_DownloadRFIAnswerFile));
            if (answerFile.AnswerIteration > 0)
            {
                detailLines.Add(Properties.Resources.History_AnswerIteration.Format(answerFile.AnswerIteration.ToString()));
            }

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        private static string CreateDownloadContentDetails(BRIRIBEX.Audit.DownloadContent downloadContent, AuditTrailDetailsContext context, string format)
        {
            return format.Format(downloadContent.FileName);
        }

        /// <summary>
        /// If the item was never named earlier in the history, for example by a received
        /// transmittal, the raw item id is shown instead.
        /// </summary>
        private static string CreateUnlockResponseDetails(BRIRIBEX.Audit.UnlockResponse unlockResponse, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();

            var itemName = context.ItemNames.ContainsKey(unlockResponse.PackageItemId) ? context.ItemNames[unlockResponse.PackageItemId] : unlockResponse.PackageItemId.ToString();
            var recipientName = unlockResponse.Recipient.GetFullName();
            detailLines.Add(Properties.Resources.History_Unlocked.Format(itemName, recipientName));

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Builds the header line for the kind of responder, then a pending-count line, then one
        /// line per response type listing the items that received it.
        /// </summary>
        private static string CreateSendResponseDetails(GetAuditResponse.AuditRecord row, BRIRIBEX.Audit.Response response, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();

            if (response.IsAdvisory)
            {
                PopulateResponseDetailsForAdvisor(detailLines, row, response);
            }
            else if (row.OperationType == AuditOperationType.DelegateRespond)
            {
                PopulateResponseDetailsForDelegate(detailLines, row, response);
            }
            else
            {
                PopulateResponseDetailsForRecipient(detailLines, row, response);
            }

            // The pending line appears only for a positive count; a null or zero count adds
            // nothing.
            if (response.PendingResponseCount != null && response.PendingResponseCount > 0)
            {
                detailLines.Add(Properties.Resources.History_ResponsesPending.Format(response.PendingResponseCount.ToString()));
            }

            PopulateResponseItems(detailLines, response, context);

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Same layout as CreateSendResponseDetails, but the header always uses the delegate
        /// wording regardless of the advisory flag.
        /// </summary>
        private static string CreateSendDelegateResponseDetails(GetAuditResponse.AuditRecord row, BRIRIBEX.Audit.Response response, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();

            PopulateResponseDetailsForDelegate(detailLines, row, response);


            if (response.PendingResponseCount != null && response.PendingResponseCount > 0)
            {
                detailLines.Add(Properties.Resources.History_ResponsesPending.Format(response.PendingResponseCount.ToString()));
            }

            PopulateResponseItems(detailLines, response, context);

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Advisory responses name the first user the response was made on behalf of, not the
        /// acting user.
        /// </summary>
        private static void PopulateResponseDetailsForAdvisor(List<string> detailLines, GetAuditResponse.AuditRecord row, BRIRIBEX.Audit.Response response)
        {
            // Only an exact zero selects the final wording. A null pending count compares unequal
            // to zero, so it gets the non-final text.
            var historyKey = (response.PendingResponseCount == 0)
                ? Properties.Resources.History_FinalAdvisoryResponse
                : Properties.Resources.History_AdvisoryResponse;

            // If the response carries no on-behalf-of users, no header line is written.
            var user = response.OnBehalfOfUsersInfo.FirstOrDefault();

            if (user != null)
                detailLines.Add(historyKey.Format(user.GetFullName()));
        }

        /// <summary>
        /// Names the acting user from the audit row. A zero pending count selects the
        /// final-response wording.
        /// </summary>
        private static void PopulateResponseDetailsForDelegate(List<string> detailLines, GetAuditResponse.AuditRecord row, BRIRIBEX.Audit.Response response)
        {
            var historyKey = (response.PendingResponseCount == 0)
                ? Properties.Resources.History_FinalResponseDelegate
                : Properties.Resources.History_ResponseDelegate;

            detailLines.Add(historyKey.Format(row.UserInfo.GetFullName()));
        }

        /// <summary>
        /// Same rule as the delegate variant, but with the recipient wording.
        /// </summary>
        private static void PopulateResponseDetailsForRecipient(List<string> detailLines, GetAuditResponse.AuditRecord row, BRIRIBEX.Audit.Response response)
        {
            var historyKey = (response.PendingResponseCount == 0) ? Properties.Resources.History_FinalResponse : Properties.Resources.History_Response;

            detailLines.Add(historyKey.Format(row.UserInfo.GetFullName()));
        }

        /// <summary>
        /// Groups item names by response type so each type gets one line. For example, items A and
        /// C approved and B rejected give "Approved: A, C" and "Rejected: B", using the localized
        /// labels.
        /// </summary>
        private static void PopulateResponseItems(List<string> detailLines, BRIRIBEX.Audit.Response response, AuditTrailDetailsContext context)
        {
            var dictionary = new Dictionary<ResponseType, List<string>>();
            foreach (var itemResponse in response.ItemResponses)
            {
                if (!dictionary.ContainsKey(itemResponse.ResponseType.Type))
                {
                    dictionary.Add(itemResponse.ResponseType.Type, new List<string>());
                }

                var itemName = context.ItemNames.ContainsKey(itemResponse.PackageItemId) ? context.ItemNames[itemResponse.PackageItemId] : itemResponse.PackageItemId.ToString();
                dictionary[itemResponse.ResponseType.Type].Add(itemName);
            }
            foreach (var item in dictionary)
            {
                // Types without a label, such as pending, are left out because allowPending is
                // false here.
                var responseTypeLabel = GetResponseTypeLabel(item.Key);
                if (responseTypeLabel != null)
                {
                    detailLines.Add("{0}: {1}".Format(responseTypeLabel, String.Join(", ", item.Value.ToArray())));
                }
            }
        }

        /// <summary>
        /// Returns the localized label for a response type. Any other type returns the pending
        /// label when allowPending is set and null otherwise, and callers use null to hide the
        /// entry.
        /// </summary>
        private static string GetResponseTypeLabel(ResponseType responseType, bool allowPending = false)
        {
            switch (responseType)
            {
                case ResponseType.Approved:
                    return Properties.Resources.Response_Approved;

                case ResponseType.ApprovedWithComments:
                    return Properties.Resources.Response_ApprovedWithComments;

                case ResponseType.ReviseResubmit:
                    return Properties.Resources.Response_ReviseResubmit;

                case ResponseType.Rejected:
                    return Properties.Resources.Response_Rejected;

                case ResponseType.WillNotRespond:
                    return Properties.Resources.Response_WillNotRespond;

                case ResponseType.CommentOnly:
                    return Properties.Resources.Response_CommentOnly;

                default:
                    return allowPending ? Properties.Resources.Response_Pending : null;
            }
        }

        /// <summary>
        /// Lists each item of a saved but not yet sent response on its own line: the item name,
        /// then its label, comment and attachments joined with "; ".
        /// </summary>
        private static string CreateSavedResponseDetails(GetAuditResponse.User user, BRIRIBEX.Audit.Response response, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();
            var historyKey = Properties.Resources.History_SavedResponse;
            detailLines.Add(historyKey.Format(user.GetFullName()));

            foreach (var itemResponse in response.ItemResponses)
            {
                var itemName = context.ItemNames.ContainsKey(itemResponse.PackageItemId) ? context.ItemNames[itemResponse.PackageItemId] : itemResponse.PackageItemId.ToString();
                // Pending is allowed here, so items still without a decision show a label instead
                // of being dropped.
                string responseTypeLabel = GetResponseTypeLabel(itemResponse.ResponseType.Type, allowPending: true);
                var responseDetailLines = new List<string>();
                responseDetailLines.Add(responseTypeLabel);

                if (!string.IsNullOrWhiteSpace(itemResponse.Comment))
                {
                    responseDetailLines.Add(itemResponse.Comment);
                }

                if (itemResponse.Attachments.Any())
                {
                    var attachmentNames = itemResponse.Attachments.Select(a => a.Name);
                    responseDetailLines.Add(string.Format(Properties.Resources.History_ResponseAttachments, String.Join(", ", attachmentNames)));
                }

                // For example, an item with a label, a comment and two attachments produces "name:
                // label; comment; attachments text".
                detailLines.Add("{0}: {1}".Format(itemName, String.Join("; ", responseDetailLines.ToArray())));
            }

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// The first line is chosen from two flags: saved versus sent, and preliminary versus
        /// regular answer. Text, iteration, attachments and custom properties follow only when
        /// present.
        /// </summary>
        private static string CreateAnswerDetails(AuditOperationType operationType, BRIRIBEX.Audit.Answer answer, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();
            var isPreliminaryAnswer = answer.AnswerType == PackageQuestionAnswerType.Preliminary;
            var isAnswerSaved = operationType == AuditOperationType.SavedRfiAnswer;
            string historyKey = null;
            if (isAnswerSaved)
            {
                historyKey = isPreliminaryAnswer ? Properties.Resources.History_PreliminaryAnswerSaved : Properties.Resources.History_AnswerSaved;
            }
            else
            {
                historyKey = isPreliminaryAnswer ? Properties.Resources.History_PreliminaryAnswer : Properties.Resources.History_Answer;
            }
            detailLines.Add(historyKey);

            if (!string.IsNullOrWhiteSpace(answer.AnswerText))
            {
                detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Response, answer.AnswerText));
            }
            if (answer.Iteration > 0)
            {
                detailLines.Add(Properties.Resources.History_AnswerIteration.Format(answer.Iteration.ToString()));
            }
            if (answer.Attachments != null && answer.Attachments.Any())
            {
                detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Attachments, String.Join(", ", answer.Attachments.Select(a => a.Name).ToArray())));
            }
            // Custom properties of answers are printed in full each time, because the helper is
            // called without a property history.
            if (answer.TemplatableProperties != null && answer.TemplatableProperties.Any())
            {
                CheckAnswerPropertiesChanges(context.LogScope, detailLines, answer.TemplatableProperties, context.EBStorageSettings);
            }

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Copies the answer's template properties into the draft property shape so the package
        /// property formatter can be reused. It passes no history dictionary, so every property
        /// comes out as a plain "name: value" line.
        /// </summary>
        private static void CheckAnswerPropertiesChanges(ILogContext logScope, List<string> detailLines, ICollection<BRIRIBEX.Audit.Answer.TemplatableProperty> customProperties, IDictionary<Guid, EBStorageSettings> eBStorageSettings)
        {
            if (customProperties == null || !customProperties.Any())
            {
                return;
            }

            // Only the value and the template fields the formatter reads are copied; other members
            // of the answer property are not carried over.
            var properties = customProperties.Select(p => new BRIRIBEX.Audit.OutgoingPackageDraft.TemplatableProperty
            {
                Value = p.Value,
                Template = new BRIRIBEX.Audit.OutgoingPackageDraft.TemplatableProperty.PropertyTemplate
                {
                    DataType = p.Template.DataType,
                    IsMultiValue = p.Template.IsMultiValue,
                    IsValueRequired = p.Template.IsValueRequired,
                    Name = p.Template.Name,
                    SequenceNumber = p.Template.SequenceNumber
                }
            }).ToList();

            // The null history argument makes CheckPackagePropertiesChanges skip diffing and leave
            // no state behind.
            CheckPackagePropertiesChanges(logScope, detailLines, properties, null, eBStorageSettings);
        }

        /// <summary>
        /// Writes one line per custom property in template sequence order. With a history
        /// dictionary keyed by sequence number, a property already seen is reported only when its
        /// formatted value changed, and the latest value is stored for the next save. Without the
        /// dictionary every property is listed plainly.
        /// </summary>
        private static void CheckPackagePropertiesChanges(ILogContext logScope, List<string> detailLines, ICollection<BRIRIBEX.Audit.OutgoingPackageDraft.TemplatableProperty> customProperties, Dictionary<int, string> propertiesContext, IDictionary<Guid, EBStorageSettings> eBStorageSettings)
        {
            if (customProperties == null || !customProperties.Any())
            {
                return;
            }

            // Sorting by sequence number keeps the order of lines stable between saves, whatever
            // order the payload uses.
            var sortedByMetadataDefinition = customProperties.OrderBy(x => x.Template.SequenceNumber);
            foreach (var customProperty in sortedByMetadataDefinition)
            {
                AttributeDataType type = customProperty.Template.DataType;
                // The stored value is split into individual strings for the data type. Special
                // types are then reformatted one value at a time before being joined with "; ".
                var parsedValue = Model.Properties.PropertyConverter.ParsePropertyValues(customProperty.Value, type);
                switch (type)
                {
                    case AttributeDataType.ValueWithJustification:
                        // Each value is a JSON object with a value and a justification, shown as
                        // "[value - justification]".
                        parsedValue = parsedValue.Select(x =>
                        {
                            var valueWithJustification = JsonConvert.DeserializeObject<BTSTypes.Objects.ValueWithJustification>(x);
                            return "[{0} - {1}]".Format(valueWithJustification.Value, valueWithJustification.Justification);
                        }).ToList();
                        break;
                    case AttributeDataType.EBDocument:
                        parsedValue = CreateEbObjectLinks(logScope, eBStorageSettings, EbObjectClassType.Document, parsedValue);
                        break;
                    case AttributeDataType.EBLocation:
                        parsedValue = CreateEbObjectLinks(logScope, eBStorageSettings, EbObjectClassType.Location, parsedValue);
                        break;
                    case AttributeDataType.EBProject:
                        parsedValue = CreateEbObjectLinks(logScope, eBStorageSettings, EbObjectClassType.Project, parsedValue);
                        break;
                    case AttributeDataType.EBTag:
                        parsedValue = CreateEbObjectLinks(logScope, eBStorageSettings, EbObjectClassType.Tag, parsedValue);
                        break;
                }

                var value = string.Join("; ", parsedValue);
                // For example, if the first save stored "Civil" for sequence 3 and this save has
                // "Structural", a change line with new and old values is written. If it is "Civil"
                // again, CheckPropertyChange writes nothing.
                if (propertiesContext != null && propertiesContext.ContainsKey(customProperty.Template.SequenceNumber))
                {
                    CheckPropertyChange(detailLines, customProperty.Template.Name, value, propertiesContext[customProperty.Template.SequenceNumber]);
                }
                else
                {
                    detailLines.Add("{0}: {1}".Format(customProperty.Template.Name, value));
                }
                // The new value is stored even when no line was written, so the next save compares
                // against this one.
                if (propertiesContext != null)
                {
                    propertiesContext[customProperty.Template.SequenceNumber] = value;
                }
            }
        }

        /// <summary>
        /// Groups the object ids by repository and resolves each group through that repository's
        /// settings. Without any settings, the ids are returned as plain strings. Groups whose
        /// repository has no entry in the settings are left out of the result.
        /// </summary>
        private static ICollection<string> CreateEbObjectLinks(ILogContext logScope, IDictionary<Guid, EBStorageSettings> assetWiseConfiguration, EbObjectClassType objectType, IEnumerable<string> ids)
        {
            var saved = PWRFI.GroupEbObjectsByRepository(assetWiseConfiguration, ids);
            if (assetWiseConfiguration == null)
            {
                return saved.SelectMany(id => id.Value).Select(i => i.ToString()).ToList();
            }

            var result = new List<string>();
            foreach (var pair in saved)
            {
                if (assetWiseConfiguration.ContainsKey(pair.Key))
                {
                    result.AddRange(CreateEbObjectLinks(logScope, assetWiseConfiguration[pair.Key], objectType, pair.Value));
                }
            }

            return result;

        }

        /// <summary>
        /// Resolves one repository's ids to display strings. Known failures become a single message
        /// entry, so one property value shows the error instead of the whole history failing.
        /// </summary>
        private static ICollection<string> CreateEbObjectLinks(ILogContext logScope, EBStorageSettings assetWiseConfiguration, EbObjectClassType objectType, IEnumerable<int> ids)
        {
            try
            {
                return CreateEbObjectUrls(logScope, assetWiseConfiguration, objectType, ids.ToArray())
                    .ToList();
            }
            catch (FormatException fex)
            {
                // Values that cannot be parsed as ids are traced and replaced by a localized
                // parsing error text.
                System.Diagnostics.Trace.WriteLine("Unrecognized attribute values.");
                System.Diagnostics.Trace.WriteLine(fex.ToString());
                return new List<string> { Properties.Resources.ErrorAssetWiseAttributeIdParsing };
            }
            catch (WSGSharp.Error ae)
            {
                // Service errors are turned into their extracted message and shown as the property
                // value.
                return new List<string> { PWRFI.ExtractAssetWiseExceptionMessage(ae) };
            }
        }

        /// <summary>
        /// Fetches the objects synchronously through the async client. An object without a display
        /// name is shown by its id; otherwise a value-list entry description is built for this
        /// repository.
        /// </summary>
        private static IEnumerable<string> CreateEbObjectUrls(ILogContext logScope, EBStorageSettings ebStorage, EbObjectClassType objectType, IEnumerable<int> ids)
        {
            // Without storage settings there is nothing to query, so the ids yield no text at all.
            if (ebStorage == null)
            {
                return new List<string>();
            }

            var ebConfig = ebStorage.ToAssetWiseConfiguration();
            var client = EbClient.CreateInstance(ebConfig, logScope);
            try
            {
                // The projection is lazy, but the caller's ToList runs it inside the caller's try
                // block, so its errors are still caught there.
                return AsyncBridge.Await(() => client.GetEbObjectsAsync(objectType, ids)).Select(o => o.DisplayName == null ? o.Id : PWRFI.CreateEBValueListEntry(ebStorage.Id, o).Description);
            }
            catch (AggregateException agg)
            {
                // Rethrows the first inner exception of an AggregateException, so the typed catch
                // blocks in the caller can recognize FormatException or WSGSharp.Error.
                throw agg.InnerExceptions.First();
            }
        }

        /// <summary>
        /// The header depends on accepted versus rejected and on preliminary versus regular answer.
        /// It is followed by the optional message, the iteration and a due date change.
        /// </summary>
        private static string CreateAnswerReactionDetails(BRIRIBEX.Audit.AnswerReaction answerReaction, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();
            var isAccepted = answerReaction.ReactionType == PackageQuestionAnswerReactionType.Accepted;
            var isPreliminaryAnswer = answerReaction.AnswerType == PackageQuestionAnswerType.Preliminary;
            string historyKey = null;
            if (isAccepted)
            {
                historyKey = isPreliminaryAnswer ? Properties.Resources.History_PreliminaryAccepted : Properties.Resources.History_AnswerAccepted;
            }
            else
            {
                historyKey = isPreliminaryAnswer ? Properties.Resources.History_PreliminaryRejected : Properties.Resources.History_AnswerRejected;
            }
            detailLines.Add(historyKey);

            if (!String.IsNullOrWhiteSpace(answerReaction.ReactionText))
            {
                detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Message, answerReaction.ReactionText));
            }

            if (answerReaction.Iteration > 0)
            {
                detailLines.Add(Properties.Resources.History_AnswerIteration.Format(answerReaction.Iteration.ToString()));
            }

            // The due date change line is written only when both the old and the new due date are
            // present, and CheckPropertyChange adds it only if they format differently.
            if (answerReaction.OldResponseDueDate.HasValue)
            {

                if (answerReaction.NewResponseDueDate.HasValue)
                {
                    CheckPropertyChange(detailLines, Properties.Resources.Prop_ResponseDueDate, answerReaction.NewResponseDueDate.Value.ToAuditDetailsString(context, false), answerReaction.OldResponseDueDate.Value.ToAuditDetailsString(context, false), escapeHtml: false);
                }
            }

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Only a rejection carries the reviewer's comment. An approval shows just the approved
        /// text for the preliminary or regular draft.
        /// </summary>
        private static string CreateAnswerReviewDetails(BRIRIBEX.Audit.AnswerReviewResponse answerReview)
        {
            List<string> detailLines = new List<string>();
            bool isRejected = answerReview.ReviewType == BRIRIBEX.Audit.AnswerReviewResponse.AnswerReviewResponseStatus.Rejected;
            bool isPreliminaryAnswer = answerReview.AnswerType == PackageQuestionAnswerType.Preliminary;

            string historyKey = null;

            if (isRejected)
            {
                historyKey = isPreliminaryAnswer ? Properties.Resources.Label_Preliminary_Draft_Response_Was_Rejected : Properties.Resources.Label_Draft_Response_Was_Rejected;
            }
            else
            {
                historyKey = isPreliminaryAnswer ? Properties.Resources.Label_Preliminary_Draft_Response_Was_Approved : Properties.Resources.Label_Draft_Response_Was_Approved;
            }

            detailLines.Add(historyKey);

            // An approval with a comment still shows no message line.
            if (isRejected && answerReview.ReviewComment.HasValue())
            {
                detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Message, answerReview.ReviewComment).Format());
            }

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// A Sent request names the reviewer's email, worded for a preliminary or regular draft.
        /// Any other state is reported as a cancelled request, without a comment.
        /// </summary>
        private static string CreateAnswerReviewRequestDetails(BRIRIBEX.Audit.AnswerReviewRequest answerReviewRequest)
        {
            List<string> detailLines = new List<string>();
            // Every state other than Sent, not only an explicit cancel, takes the cancelled
            // wording.
            bool isPending = answerReviewRequest.RequestState == BRIRIBEX.Audit.AnswerReviewRequest.AnswerReviewRequestStatus.Sent;

            bool isPreliminaryAnswer = ((BRIRIBEX.Audit.Answer)answerReviewRequest).AnswerType == PackageQuestionAnswerType.Preliminary;

            string historyKey = null;

            if (isPending)
            {
                historyKey = isPreliminaryAnswer ? string.Format(Properties.Resources.Label_Preliminary_Draft_Response_Sent_For_Approval_To_0, answerReviewRequest.ReviewerInfo.Email) : string.Format(Properties.Resources.Label_Draft_Response_Sent_For_Approval_To_0, answerReviewRequest.ReviewerInfo.Email);
            }
            else
            {
                historyKey = Properties.Resources.Label_Request_Appoval_Request_Was_Cancelled;
            }

            detailLines.Add(historyKey);

            if (isPending && answerReviewRequest.ReviewRequestComment.HasValue())
            {
                detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Message, answerReviewRequest.ReviewRequestComment).Format());
            }

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Lists the forwarded package's subject, then its recipients, comment and classification,
        /// each only when present.
        /// </summary>
        private static string CreateForwardPackageDetails(BRIRIBEX.Audit.ForwardPackage forwardPackage, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();
            var newPackage = forwardPackage.NewPackage;
            detailLines.Add(Properties.Resources.Forwarding_Package);
            detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Subject, newPackage.Name));
            if (forwardPackage.Recipients != null && forwardPackage.Recipients.Count > 0)
            {
                detailLines.Add(Properties.Resources.History_PackageRecipients.Format(GetRecipientNames(forwardPackage.Recipients)));
            }
            if (newPackage.Comment.HasValue())
            {
                detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Comments, newPackage.Comment));
            }
            if (newPackage.ClassificationLabel.HasValue())
            {
                detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Classification, newPackage.ClassificationLabel));
            }

            return string.Join(Environment.NewLine, detailLines);
        }

        /// <summary>
        /// Writes the forwarded RFI's subject, the recipients who must respond, the question and
        /// the classification. A single question also becomes the baseline for later RFI draft
        /// diffs.
        /// </summary>
        private static string CreateForwardRFIDetails(BRIRIBEX.Audit.ForwardRFI forwardRFI, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();
            var newPackage = forwardRFI.NewPackage;
            detailLines.Add(Properties.Resources.History_ForwardedDraft);
            detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Subject, newPackage.Name));
            if (forwardRFI.Recipients != null)
            {
                // Only recipients whose response flag is exactly true are listed; false and null
                // are skipped.
                var requireRespondingRecipients = forwardRFI.Recipients.Where(r => r.IsRespRequired == true).ToArray();
                if (requireRespondingRecipients.Any())
                {
                    detailLines.Add(Properties.Resources.History_RecipientsAdded.Format(GetRecipientNames(requireRespondingRecipients)));
                }
            }
            // The question is recorded only when exactly one exists. With none or several,
            // LastSavedRFIQuestion keeps its previous value.
            if (forwardRFI.Questions != null && forwardRFI.Questions.Count == 1)
            {
                context.LastSavedRFIQuestion = forwardRFI.Questions.First();
                if (!string.IsNullOrWhiteSpace(context.LastSavedRFIQuestion.Text))
                {
                    detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Question, context.LastSavedRFIQuestion.Text));
                }
                if (!string.IsNullOrWhiteSpace(context.LastSavedRFIQuestion.FoundBy) && context.LastSavedRFIQuestion.FoundDate != null)
                {
                    detailLines.Add(string.Format(Properties.Resources.History_IdentifiedBy_On, "{0}".Format(context.LastSavedRFIQuestion.FoundBy), context.LastSavedRFIQuestion.FoundDate.Value.ToAuditDetailsString(context, dateOnly: false)));
                }
                var priorityLabel = GetPriorityLabel(context.LastSavedRFIQuestion.Priority);
                if (priorityLabel != null)
                {
                    detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Priority, priorityLabel));
                }
            }

            if (!string.IsNullOrWhiteSpace(newPackage.ClassificationLabel))
            {
                detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Classification, newPackage.ClassificationLabel));
            }

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Handles both removal variants. The draft variant lists the affected item names; the
        /// answer variant adds the answer iteration when it is positive.
        /// </summary>
        private static string CreateAdditionalReviewerDetails(BRIRIBEX.Audit.RemovePackageReviewers removeAdditionalReviewer)
        {
            var detailLines = new List<string>();
            // The runtime type decides the wording as well as which extra line follows, reviewers
            // or responders.
            var isDraftOperation = removeAdditionalReviewer is BRIRIBEX.Audit.RemoveAdditionalReviewer;
            var reviewersEmails = removeAdditionalReviewer.Reviewers.Select(r => r.User.Email);
            detailLines.Add((isDraftOperation ? Properties.Resources.History_AdditionalReviewersRemoved : Properties.Resources.History_AdditionalRespondersRemoved).Format(string.Join(", ", reviewersEmails.ToArray())));

            if (isDraftOperation)
            {
                var additionalReviewer = removeAdditionalReviewer as BRIRIBEX.Audit.RemoveAdditionalReviewer;
                if (additionalReviewer.PackageItems != null)
                {
                    detailLines.Add(Properties.Resources.History_AdditionalReviewItems.Format(string.Join(", ", additionalReviewer.PackageItems.Select(i => i.Name).ToArray())));
                }
            }
            else
            {
                var removeAnswerAdvisor = removeAdditionalReviewer as BRIRIBEX.Audit.RemoveAnswerAdvisors;
                if (removeAnswerAdvisor.Answer.Iteration > 0)
                {
                    detailLines.Add(Properties.Resources.History_AnswerIteration.Format(removeAnswerAdvisor.Answer.Iteration.ToString()));
                }
            }

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Handles reviewer additions for drafts and advisor additions for answers. Both end with
        /// the optional message and a due date line that is always written.
        /// </summary>
        private static string CreateAdditionalReviewerDetails(AuditTrailDetailsContext context, BRIRIBEX.Audit.AddPackageReviewers addAdditionalReviewers)
        {
            var detailLines = new List<string>();
            var isDraftOperation = addAdditionalReviewers is BRIRIBEX.Audit.AddAdditionalReviewers;
            var reviewersEmails = addAdditionalReviewers.Reviewers.Select(r => r.User.Email);
            detailLines.Add((isDraftOperation ? Properties.Resources.History_AdditionalReviewersAdded : Properties.Resources.History_AdditionalRespondersAdded).Format(string.Join(", ", reviewersEmails.ToArray())));

            if (isDraftOperation)
            {
                var additionalReviewers = addAdditionalReviewers as BRIRIBEX.Audit.AddAdditionalReviewers;
                // Only the first package item is checked to decide whether a consolidator was
                // assigned.
                var consolidator = additionalReviewers.PackageItems?.FirstOrDefault();
                if (consolidator != null && consolidator.IsConsolidatorResponse)
                {
                    detailLines.Add(Properties.Resources.History_Assigned_Consolidator.Format(consolidator.Recipient.Email));
                }
                // Any added reviewer flagged as consolidator adds one line, however many are
                // flagged.
                if (additionalReviewers.Reviewers.Any(x => x.IsConsolidator))
                {
                    detailLines.Add(Properties.Resources.History_Reviewer_Marked_As_Consolidator);
                }

                if (additionalReviewers.PackageItems != null)
                {
                    detailLines.Add(Properties.Resources.History_AdditionalReviewItems.Format(string.Join(", ", additionalReviewers.PackageItems.Select(i => i.Name).ToArray())));

                }
            }
            else
            {
                var addAnswerAdvisors = addAdditionalReviewers as BRIRIBEX.Audit.AddAnswerAdvisor;

                if (addAnswerAdvisors != null)
                {
                    if (addAnswerAdvisors.Answer.IsConsolidatorAnswer)
                    {
                        detailLines.Add(Properties.Resources.History_Assigned_Consolidator.Format(addAnswerAdvisors.Answer.Recipient.Email));
                    }
                    if (addAnswerAdvisors.Reviewers.Any(x => x.IsConsolidator))
                    {
                        detailLines.Add(Properties.Resources.History_Marked_As_Consolidator);
                    }
                    var answerIteration = addAnswerAdvisors.Answer.Iteration;
                    if (answerIteration > 0)
                    {
                        detailLines.Add(Properties.Resources.History_AnswerIteration.Format(answerIteration.ToString()));
                    }
                }
            }

            if (!String.IsNullOrWhiteSpace(addAdditionalReviewers.Message))
            {
                detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Message, addAdditionalReviewers.Message));
            }

            // The due date line is always written, formatted through the context with dateOnly
            // false.
            detailLines.Add("{0}: {1}".Format(string.Format(Properties.Resources.Prop_ResponseDueDate), addAdditionalReviewers.DueDate.ToAuditDetailsString(context, false)));

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Names the user who recalled the package and adds the reason only when it is not null or
        /// empty.
        /// </summary>
        private static string CreateRecallPackageDetails(BRIRIBEX.Audit.RecallPackage recallPackage)
        {
            var detailLines = new List<string>();

            detailLines.Add(Properties.Resources.History_RecalledPackage.Format(recallPackage.RecalledByUser.GetFullName()));
            if (!String.IsNullOrEmpty(recallPackage.RecallReason))
            {
                detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_RecallReason, recallPackage.RecallReason));
            }

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Names the row's user as the rejecter, not a user from the payload, and adds the reason
        /// only when it is not null or empty.
        /// </summary>
        private static string CreateRejectPackageDetails(GetAuditResponse.User user, BRIRIBEX.Audit.RejectPackage rejectPackage)
        {
            var detailLines = new List<string>();

            detailLines.Add(Properties.Resources.History_RejectedPackage.Format(user.GetFullName()));
            if (!String.IsNullOrEmpty(rejectPackage.RejectReason))
            {
                detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_RejectReason, rejectPackage.RejectReason));
            }

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Shows the RFI's subject and issuer with the issuer's organization, then the recipient
        /// list when it is not empty.
        /// </summary>
        private static string CreateReceiveRfiDetails(BRIRIBEX.Audit.ReceiveRfi package, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();
            var creator = package.Package.IssuedBy;
            detailLines.Add(Properties.Resources.History_ReceivedRfi.Format(package.Package.Name, creator.GetFullName(), creator.Organization.Name));
            if (package.Recipients != null && package.Recipients.Count > 0)
            {
                detailLines.Add(Properties.Resources.History_PackageRecipients.Format(GetRecipientNames(package.Recipients)));
            }

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// RFI recipients are listed by full name, while transmittal recipients are listed by email
        /// in the overload below.
        /// </summary>
        private static string GetRecipientNames(IEnumerable<BRIRIBEX.Audit.ReceiveRfi.Recipient> collection)
        {
            return string.Join(", ", collection.Select(r => r.User.GetFullName()).ToArray());
        }

        /// <summary>
        /// Besides the text, registers every item's name in context.ItemNames. Later response and
        /// unlock records use these names in place of raw item ids.
        /// </summary>
        private static string CreateReceiveTransmittalDetails(BRIRIBEX.Audit.ReceiveTransmittal package, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();
            var creator = package.Package.IssuedBy;

            detailLines.Add(Properties.Resources.History_ReceivedTransmittal.Format(package.Package.Name, creator.GetFullName(), creator.Organization.Name));
            detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Purpose, package.Package.PurposeName));
            if (package.Recipients != null && package.Recipients.Count > 0)
            {
                detailLines.Add(Properties.Resources.History_PackageRecipients.Format(GetRecipientNames(package.Recipients)));
            }

            // The indexer overwrites earlier names, so a received transmittal that renames an item
            // updates later lines.
            foreach (var item in package.Items)
            {
                context.ItemNames[item.Id] = item.Name;
            }

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Transmittal recipients are listed by email, while the RFI overload uses full names.
        /// </summary>
        private static string GetRecipientNames(ICollection<BRIRIBEX.Audit.ReceiveTransmittal.Recipient> collection)
        {
            return string.Join(", ", collection.Select(r => r.User.Email).ToArray());
        }

        /// <summary>
        /// Used when a person's name comes back as "&lt;system&gt;". Only acknowledgement and
        /// recall payloads carry a usable name; every other case falls back to the localized system
        /// label.
        /// </summary>
        private static string GetRecipientNameFromDetails(GetAuditResponse.AuditRecord row)
        {
            // Deserializes the payload a second time; the result built in CreateAuditTrailDetails
            // is not passed in here.
            var details = BRIRIBEX.Audit.AuditDataDeserializer.Deserialize(row.OperationDataType, row.OperationData);

            if (details is BRIRIBEX.Audit.RecipientAcknowledged recipient)
            {
                if (!recipient.RecipientFullName.HasValue())
                {
                    return Properties.Resources.History_System;
                }

                return recipient.RecipientFullName;
            }
            else if (details is BRIRIBEX.Audit.RecallPackage recallPackage)
            {
                if (recallPackage.RecalledByUser == null)
                {
                    return Properties.Resources.History_System;
                }

                return recallPackage.RecalledByUser.GetFullName();
            }

            return Properties.Resources.History_System;
        }

        /// <summary>
        /// Produces "type (file name)". File types without a localized label show their enum member
        /// name.
        /// </summary>
        private static string CreateSubmitFileDetails(BRIRIBEX.Audit.SubmitFile submitFile)
        {
            string uploadedType = null;

            switch (submitFile.FileType)
            {
                case PackageFileType.CoverLetter:
                    uploadedType = Properties.Resources.FileType_CoverLetter;
                    break;
                case PackageFileType.PackageDocumentsFile:
                    uploadedType = Properties.Resources.FileType_PackageDocumentsFile;
                    break;
                case PackageFileType.PackageResponsesFile:
                    uploadedType = Properties.Resources.FileType_PackageResponsesFile;
                    break;
                default:
                    uploadedType = submitFile.FileType.ToString();
                    break;
            }

            return "{0} ({1})".Format(uploadedType, submitFile.Name);
        }

        /// <summary>
        /// Maps an issue status to its label; statuses without a case show their enum member name.
        /// </summary>
        private static string CreatePackageIssueStatusDetails(BRIRIBEX.Audit.PackageIssue packageIssue)
        {
            switch (packageIssue.IssueStatus)
            {
                case IssueStatus.NotIssued:
                    return Properties.Resources.Status_NotIssued;
                case IssueStatus.BeingIssued:
                    return Properties.Resources.Status_BeingIssued;
                case IssueStatus.Issued:
                    return Properties.Resources.Status_Issued;
                case IssueStatus.SentForReview:
                    return Properties.Resources.Status_SentForReview;
                case IssueStatus.Recalled:
                    return Properties.Resources.Status_Recalled;
                case IssueStatus.IssuedAndReacted:
                    return Properties.Resources.Status_IssuedAndReacted;
                case IssueStatus.ReceivedForReview:
                    return Properties.Resources.Status_ReceivedForReview;
                default:
                    return packageIssue.IssueStatus.ToString();
            }
        }

        /// <summary>
        /// The RFI and transmittal recipient types differ, so there are two overloads with the same
        /// body: success or failure wording followed by the recipients' emails.
        /// </summary>
        private static string CreateSendPackageDetails(bool success, ICollection<BRIRIBEX.Audit.SendRFI.Recipient> recipients, AuditTrailDetailsContext context)
        {
            return (success ? Properties.Resources.History_SendSucceded : Properties.Resources.History_SendFailed).Format(
                string.Join(", ", recipients.Select(r => r.User.Email).ToArray()));
        }

        private static string CreateSendPackageDetails(bool success, ICollection<BRIRIBEX.Audit.SendTransmittal.Recipient> recipients, AuditTrailDetailsContext context)
        {
            return (success ? Properties.Resources.History_SendSucceded : Properties.Resources.History_SendFailed).Format(
                string.Join(", ", recipients.Select(r => r.User.Email).ToArray()));
        }

        /// <summary>
        /// Picks the opening line of a new draft from how it was created. Forwarded, copied and
        /// new-version drafts include the source subject and code. No template and unknown types
        /// get the plain new-draft line.
        /// </summary>
        private static string BuildUsedTemplateTypeString(BRIRIBEX.Audit.SaveDraft.UsedTemplateType templateType, string templateSubject, string templateCode)
        {
            switch (templateType)
            {
                case BRIRIBEX.Audit.SaveDraft.UsedTemplateType.NoTemplate:
                    return Properties.Resources.History_NewDraft;
                case BRIRIBEX.Audit.SaveDraft.UsedTemplateType.ForwardIncoming:
                    return Properties.Resources.History_NewDraftForwarded
                        .Format(templateSubject, templateCode);
                case BRIRIBEX.Audit.SaveDraft.UsedTemplateType.CopyIncoming:
                case BRIRIBEX.Audit.SaveDraft.UsedTemplateType.CopyOutgoing:
                    return Properties.Resources.History_NewDraftFromTemplate
                        .Format(templateSubject, templateCode);
                case BRIRIBEX.Audit.SaveDraft.UsedTemplateType.NewVersion:
                    return Properties.Resources.History_NewVersionDraft
                        .Format(templateSubject, templateCode);
                default:
                    return Properties.Resources.History_NewDraft;
            }
        }

        /// <summary>
        /// The first save of a draft, when context.LastSavedState is null, lists its whole content.
        /// Each later save is compared against the stored previous save so that only changes are
        /// listed. The save then becomes the new baseline and its new recipients are registered by
        /// id.
        /// </summary>
        private static string CreateSaveDraftDetails(BRIRIBEX.Audit.SaveDraft saveDraft, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();
            // These hold purpose and cover letter names that must survive saves which leave them
            // out. They are written back onto the new baseline at the end.
            string lastSavedPackagePurposeName = null;
            string lastSavedCoverLetterFileName = null;
            // A null baseline marks the first draft save in this history.
            if (context.LastSavedState == null)
            {
                detailLines.Add(BuildUsedTemplateTypeString(saveDraft.TemplateType, saveDraft.TemplateSubject, saveDraft.TemplateCode));
                detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Subject, saveDraft.Package.Name));
                if (!string.IsNullOrEmpty(saveDraft.Package.PackagePurposeTemplateName))
                {
                    detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Purpose, saveDraft.Package.PackagePurposeTemplateName));
                }
                if (!string.IsNullOrWhiteSpace(saveDraft.Package.ClassificationLabel))
                {
                    detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Classification, saveDraft.Package.ClassificationLabel));
                }
                if (!string.IsNullOrWhiteSpace(saveDraft.Package.Comment))
                {
                    detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Comments, saveDraft.Package.Comment));
                }
                if (saveDraft.Package.IsConfidential)
                {
                    detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Confidentiality, Properties.Resources.Label_TurnedOn));
                }
                // The file and row names are printed whenever a row id is set, with an empty text
                // in place of missing names.
                if (saveDraft.Package.DxmRowId != null)
                {
                    detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_DxmFileName, saveDraft.Package.DxMatrixFileName ?? string.Empty));
                    detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_DxmRow, saveDraft.Package.DxmRowName ?? string.Empty));
                }
                if (saveDraft.RecipientsCreated != null && saveDraft.RecipientsCreated.Count > 0)
                {
                    detailLines.Add(Properties.Resources.History_RecipientsAdded.Format(GetRecipientNames(saveDraft.RecipientsCreated)));
                }
                
                // Files are registered first so that items without a name can fall back to their
                // file's name in the next call.
                CreateFilesAddedLines(context, detailLines, saveDraft);
                CreateItemsAddedLines(context, detailLines, saveDraft);
                CreateItemVersionsAddedLines(context, detailLines, saveDraft);
                CreateFoldersAddedLine(context, detailLines, saveDraft.FoldersCreated);
                CreateItemsRemovedLines(context, detailLines, saveDraft);
            }
            else
            {
                // Starts from the previous names. Later saves that carry no purpose or cover
                // letter keep them unchanged instead of showing a change to empty.
                if (context.LastSavedState.Package != null)
                {
                    lastSavedPackagePurposeName = context.LastSavedState.Package.PackagePurposeTemplateName;
                    lastSavedCoverLetterFileName = context.LastSavedState.Package.CoverLetterTemplateFileName;
                }
                if (saveDraft.Package != null && context.LastSavedState.Package != null)
                {
                    CheckPropertyChange(detailLines, Properties.Resources.Prop_Subject, saveDraft.Package.Name, context.LastSavedState.Package.Name);
                    CheckPropertyChange(detailLines, Properties.Resources.Prop_Code, saveDraft.Package.Code, context.LastSavedState.Package.Code);
                    CheckPropertyChange(detailLines, Properties.Resources.Prop_Comments, saveDraft.Package.Comment, context.LastSavedState.Package.Comment);
                    CheckPropertyChange(detailLines, Properties.Resources.Prop_Classification, saveDraft.Package.ClassificationLabel, context.LastSavedState.Package.ClassificationLabel);
                    CheckPropertyChange(detailLines, Properties.Resources.Prop_Confidentiality, saveDraft.Package.IsConfidential ? Properties.Resources.Label_TurnedOn : Properties.Resources.Label_TurnedOff, context.LastSavedState.Package.IsConfidential ? Properties.Resources.Label_TurnedOn : Properties.Resources.Label_TurnedOff);
                    // A row change reports the file as a change when the matrix itself changed,
                    // and otherwise as a plain value. The row change line follows in both cases.
                    if (context.LastSavedState.Package.DxmRowId != saveDraft.Package.DxmRowId)
                    {
                        if (context.LastSavedState.Package.DxMatrixId != saveDraft.Package.DxMatrixId)
                        {
                            detailLines.Add(Properties.Resources.History_PropertyChange.Format(Properties.Resources.Prop_DxmFileName, saveDraft.Package.DxMatrixFileName ?? string.Empty, context.LastSavedState.Package.DxMatrixFileName ?? string.Empty));
                        }
                        else
                        {
                            detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_DxmFileName, saveDraft.Package.DxMatrixFileName ?? string.Empty));
                        }
                        detailLines.Add(Properties.Resources.History_PropertyChange.Format(Properties.Resources.Prop_DxmRow, saveDraft.Package.DxmRowName ?? string.Empty, context.LastSavedState.Package.DxmRowName ?? string.Empty));
                    }
                    // The purpose is compared only when this save carries a purpose template id;
                    // without one the previous name is carried forward.
                    if (saveDraft.Package.PackagePurposeTemplateGuid != null)
                    {
                        lastSavedPackagePurposeName = saveDraft.Package.PackagePurposeTemplateName;
                        CheckPropertyChange(detailLines, Properties.Resources.Prop_Purpose, saveDraft.Package.PackagePurposeTemplateName, context.LastSavedState.Package.PackagePurposeTemplateName);
                    }
                    // Same carry-forward rule for the cover letter, keyed on a non-empty file
                    // name.
                    if (!string.IsNullOrEmpty(saveDraft.Package.CoverLetterTemplateFileName))
                    {
                        lastSavedCoverLetterFileName = saveDraft.Package.CoverLetterTemplateFileName;
                        CheckPropertyChange(detailLines, Properties.Resources.Prop_CoverLetter, saveDraft.Package.CoverLetterTemplateFileName, context.LastSavedState.Package.CoverLetterTemplateFileName);
                    }
                    // The issue, acknowledge and response due settings are each compared field by
                    // field. Each helper writes lines only for the parts that differ.
                    CheckIssueDateChange(context, detailLines, saveDraft.Package, context.LastSavedState.Package);
                    CheckAcknowledgeDueChange(context, detailLines, saveDraft.Package, context.LastSavedState.Package);
                    CheckResponseDueChange(context, detailLines, saveDraft.Package, context.LastSavedState.Package);
                }

                // Created recipients carry their own email. Updated and deleted ones carry only
                // ids, which are resolved through context.RecipientNames.
                if (saveDraft.RecipientsCreated != null && saveDraft.RecipientsCreated.Count > 0)
                {
                    detailLines.Add(Properties.Resources.History_RecipientsAdded.Format(GetRecipientNames(saveDraft.RecipientsCreated)));
                }
                if (saveDraft.RecipientsUpdated != null && saveDraft.RecipientsUpdated.Count > 0)
                {
                    detailLines.Add(Properties.Resources.History_RecipientsUpdated.Format(GetRecipientNames(saveDraft.RecipientsUpdated.Select(r => r.Id), context)));
                }
                if (saveDraft.RecipientsDeleted != null && saveDraft.RecipientsDeleted.Count > 0)
                {
                    detailLines.Add(Properties.Resources.History_RecipientsRemoved.Format(GetRecipientNames(saveDraft.RecipientsDeleted, context)));
                }

                // Registers file names before the item builders use them as fallback names.
                CreateFilesAddedLines(context, detailLines, saveDraft);
                // Collects the ids of items created or given a new version in this save, so the
                // modified-items pass does not report them a second time.
                var jutAddedItems = new HashSet<Guid>();
                var addedItems = CreateItemsAddedLines(context, detailLines, saveDraft);
                if (addedItems != null) jutAddedItems.UnionWith(addedItems);
                var addedItemVersions = CreateItemVersionsAddedLines(context, detailLines, saveDraft);
                if (addedItemVersions != null) jutAddedItems.UnionWith(addedItemVersions);
                // Runs after the added-items builders, which have already stored the new items'
                // attributes, so the just-added set is complete when it is checked.
                CreateItemsModifiedLines(context, detailLines, saveDraft, jutAddedItems);
                CreateItemsRemovedLines(context, detailLines, saveDraft);
                CreateItemVersionsRemovedLines(context, detailLines, saveDraft);
                if (saveDraft.ItemsMoved != null && saveDraft.ItemsMoved.Count > 0)
                    detailLines.Add(Properties.Resources.History_ItemsMoved.Format(string.Format(Properties.Resources.History_0_Files, saveDraft.ItemsMoved.Count)));
                CreateFoldersAddedLine(context, detailLines, saveDraft.FoldersCreated);
                if (saveDraft.FoldersDeleted != null && saveDraft.FoldersDeleted.Count > 0)
                {
                    detailLines.Add(Properties.Resources.History_FoldersDeleted.Format(GetFolderPaths(context, saveDraft.FoldersDeleted)));
                }
                // Folder renames are compared as full paths, so a renamed parent is visible in the
                // path.
                if (saveDraft.FoldersRenamed != null && saveDraft.FoldersRenamed.Count > 0)
                {
                    // Old paths are captured for all renamed folders before any name is updated,
                    // so each path shows only the names from before this save.
                    var currentFolderNames = new Dictionary<Guid, string>();
                    foreach (var folder in saveDraft.FoldersRenamed)
                    {
                        currentFolderNames[folder.Id] = CreateFolderPath(context, folder.Id);
                    }
                    // Each folder's new name is stored before its new path is built, and the
                    // result is compared against the captured old path.
                    foreach (var folder in saveDraft.FoldersRenamed)
                    {
                        context.FolderNames[folder.Id] = folder.Name;
                        CheckPropertyChange(detailLines, Properties.Resources.History_FolderRenamed, CreateFolderPath(context, folder.Id), currentFolderNames[folder.Id]);
                    }
                }
            }

            // Only a save that carries package data becomes the new baseline. The stored object is
            // this save itself, with carried-forward purpose and cover letter names written into
            // it.
            if (saveDraft.Package != null)
            {
                context.LastSavedState = saveDraft;
                if (lastSavedPackagePurposeName != null) context.LastSavedState.Package.PackagePurposeTemplateName = lastSavedPackagePurposeName;
                if (lastSavedCoverLetterFileName != null) context.LastSavedState.Package.CoverLetterTemplateFileName = lastSavedCoverLetterFileName;
            }

            // Registers each created recipient's email by id, so later saves can name updated or
            // deleted recipients.
            if (saveDraft.RecipientsCreated != null)
            {
                foreach (var recipient in saveDraft.RecipientsCreated)
                {
                    context.RecipientNames[recipient.Id] = recipient.Recipient.Email;
                }
            }

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Registers names and attributes for each created item and lists the first few with their
        /// attribute values. Returns the ids of created items, or null when there was nothing to
        /// add.
        /// </summary>
        private static HashSet<Guid> CreateItemsAddedLines(AuditTrailDetailsContext context, List<string> detailLines, BRIRIBEX.Audit.SaveDraft saveDraft)
        {
            // The early-return check also counts versioned items added at the current location,
            // but the loop below lists only the entries of ItemsCreated.
            var tacItems = saveDraft.ItemsCreated?.Concat(saveDraft.VersionedItemChanges?.Where(x => x.Action == BRIRIBEX.Audit.SaveDraft.VersionedItemAction.Added && x.Location == BRIRIBEX.Audit.SaveDraft.VersionedItemPackageLocation.Current))?.ToList();
            if (tacItems == null || !tacItems.Any())
            {
                return null;
            }

            var count = 0;
            var addedIds = new HashSet<Guid>();
            foreach (var item in saveDraft.ItemsCreated)
            {
                var itemId = item.Id;
                var attributes = saveDraft.Attributes.Where(a => a.ItemId == itemId).ToList();
                addedIds.Add(itemId);

                var name = item.Name;
                if (string.IsNullOrEmpty(name))
                {
                    // An item without a name takes its file's registered name, and otherwise its
                    // id text.
                    name = context.FileNames.ContainsKey(item.FileId) ? context.FileNames[item.FileId] : itemId.ToString();
                }
                context.ItemNames[itemId] = name;
                // Attribute values are normalized by PrepareAttributeValue and stored per item by
                // attribute id. The modified-items pass later compares against these.
                context.ItemAttributes[itemId] = attributes.ToDictionary(a => a.Id, a => PrepareAttributeValue(context, a.Val));
                foreach (var a in attributes)
                {
                    context.ItemIdByAttributeId[a.Id] = itemId;
                }

                var val = string.Join("; ", context.ItemAttributes[itemId].Values.ToArray());
                // Items one to five get a line, the sixth gets "...", and items after that are
                // registered silently.
                if (++count <= MAX_ITEMS_CHANGES)
                {
                    detailLines.Add(string.Format(Properties.Resources.History_ItemCreated, context.ItemNames[item.Id], val));
                }
                else if (count == MAX_ITEMS_CHANGES + 1)
                {
                    detailLines.Add("...");
                }
            }

            return addedIds;
        }

        /// <summary>
        /// Writes no lines itself; it only records file names by id so that items saved without a
        /// name can be labelled later.
        /// </summary>
        private static void CreateFilesAddedLines(AuditTrailDetailsContext context, List<string> detailLines, BRIRIBEX.Audit.SaveDraft saveDraft)
        {
            if (saveDraft.FilesCreated == null || saveDraft.FilesCreated.Count == 0)
            {
                return;
            }

            foreach (var file in saveDraft.FilesCreated)
            {
                if (!string.IsNullOrEmpty(file.Name))
                {
                    context.FileNames[file.Id] = file.Name;
                }
            }
        }

        /// <summary>
        /// Like CreateItemsAddedLines, but for new versions of existing items. It re-registers
        /// their names and attributes and returns their ids, or null when no new version was saved.
        /// </summary>
        private static HashSet<Guid> CreateItemVersionsAddedLines(AuditTrailDetailsContext context, List<string> detailLines, BRIRIBEX.Audit.SaveDraft saveDraft)
        {
            var versionsToAdd = saveDraft.VersionedItemChanges
                .Where(x => x.Action == BRIRIBEX.Audit.SaveDraft.VersionedItemAction.NewVersion).ToList();

            if (!versionsToAdd.Any())
            {
                return null;
            }

            var addedIds = new HashSet<Guid>();
            var count = 0;
            foreach (var item in versionsToAdd)
            {
                var itemId = item.Id;
                var attributes = saveDraft.Attributes.Where(a => a.ItemId == itemId).ToList();
                addedIds.Add(itemId);

                var name = item.Name;
                if (!name.HasValue())
                {
                    // TryGetValue leaves the value null when the file is unknown, which selects
                    // the id text as the name.
                    context.FileNames.TryGetValue(item.FileId, out var valueFromDict);
                    name = valueFromDict ?? itemId.ToString();
                }

                context.ItemNames[itemId] = name;
                context.ItemAttributes[itemId] = attributes.ToDictionary(a => a.Id, a => PrepareAttributeValue(context, a.Val));
                foreach (var a in attributes)
                {
                    context.ItemIdByAttributeId[a.Id] = itemId;
                }

                var val = string.Join("; ", context.ItemAttributes[itemId].Values.ToArray());
                if (++count <= MAX_ITEMS_CHANGES)
                {
                    // A new version without attribute values shows "-" instead of an empty value.
                    detailLines.Add(string.Format(Properties.Resources.History_ItemVersionAdded, context.ItemNames[item.Id], val.HasValue() ? val : "-"));
                }
                else if (count == MAX_ITEMS_CHANGES + 1)
                {
                    detailLines.Add("...");
                }
            }

            return addedIds;
        }

        /// <summary>
        /// Lists versioned items removed from the current package location, by name, on one line.
        /// </summary>
        private static void CreateItemVersionsRemovedLines(AuditTrailDetailsContext context, List<string> detailLines, BRIRIBEX.Audit.SaveDraft saveDraft)
        {
            var savedChanges = saveDraft.VersionedItemChanges?.Where(x =>
                x.Action == BRIRIBEX.Audit.SaveDraft.VersionedItemAction.Remove && x.Location == BRIRIBEX.Audit.SaveDraft.VersionedItemPackageLocation.Current)
                .ToList();
            
            if (savedChanges == null || !savedChanges.Any())
            {
                return;
            }

            detailLines.Add(Properties.Resources.History_ItemVersionRemoved.Format(string.Join(", ", savedChanges.Select(x => x.Name).ToArray())));
        }

        /// <summary>
        /// Combines deleted items that have a known name with versioned items removed from the
        /// previous location into one "deleted" line.
        /// </summary>
        private static void CreateItemsRemovedLines(AuditTrailDetailsContext context, List<string> detailLines, BRIRIBEX.Audit.SaveDraft saveDraft)
        {
            var itemsRemoved = new List<string>();

            // Only ids found in context.ItemNames contribute; deleted items that were never named
            // are left out of the line.
            if (saveDraft.ItemsDeleted?.Count > 0)
                itemsRemoved.AddRange(context.ItemNames.Where(item => saveDraft.ItemsDeleted.Contains(item.Key)).Select(i => i.Value));
            
            if (saveDraft.VersionedItemChanges != null)
            {
                itemsRemoved.AddRange(saveDraft.VersionedItemChanges.Where(x => x.Action == BRIRIBEX.Audit.SaveDraft.VersionedItemAction.Remove && x.Location == BRIRIBEX.Audit.SaveDraft.VersionedItemPackageLocation.Previous).Select(x => x.Name));
            }

            if (!itemsRemoved.Any())
            {
                return;
            }

            detailLines.Add(Properties.Resources.History_ItemsDeleted.Format(string.Join(", ", itemsRemoved)));
        }

        /// <summary>
        /// Reports attribute changes per item as old and new joined values. Items created or
        /// re-versioned in the same save are skipped, since their values were already listed.
        /// </summary>
        private static void CreateItemsModifiedLines(AuditTrailDetailsContext context, List<string> detailLines, BRIRIBEX.Audit.SaveDraft saveDraft, HashSet<Guid> itemsJustAdded)
        {
            if ((saveDraft.Attributes == null || saveDraft.Attributes.Count == 0)
                && (saveDraft.AttributesDeleted == null || saveDraft.AttributesDeleted.Count == 0))
            {
                return;
            }

            var changedItems = new List<Guid>();
            if (saveDraft.Attributes != null)
            {
                // An attribute saved with an item id maps to that item, and the mapping is
                // recorded. An attribute with an empty item id is resolved through the mapping
                // recorded earlier.
                foreach (var attr in saveDraft.Attributes)
                {
                    if (Guid.Empty != attr.ItemId)
                    {
                        // it is possible to send an item with attributes only without sending the Item (when just changes on the page were saved)
                        context.ItemIdByAttributeId[attr.Id] = attr.ItemId;
                        changedItems.Add(attr.ItemId);
                    }
                    else
                    {
                        // Attributes whose item was never recorded are ignored.
                        if (context.ItemIdByAttributeId.ContainsKey(attr.Id))
                        {
                            changedItems.Add(context.ItemIdByAttributeId[attr.Id]);
                        }
                    }
                }
            }
            // Deleted attributes are mapped back to their items through the recorded attribute
            // ids; unknown ids are dropped.
            if (saveDraft.AttributesDeleted != null)
            {
                changedItems.AddRange(saveDraft.AttributesDeleted.Where(id => context.ItemIdByAttributeId.ContainsKey(id)).Select(id => context.ItemIdByAttributeId[id]));
            }
            var changedItemIds = changedItems.Distinct().ToList();

            // Captures each changed item's joined values before the new values are applied, so
            // there is an old side to compare against.
            var prevAttrValues = new Dictionary<Guid, string>();
            foreach (var itemId in changedItemIds)
            {
                prevAttrValues[itemId] = string.Join("; ", context.ItemAttributes[itemId].Values.ToArray());
            }
            // Applies the new values to the stored per-item dictionaries; null attribute lists are
            // treated as empty.
            foreach (var attr in (saveDraft.Attributes ?? new BRIRIBEX.Audit.SaveDraft.Attribute[] { }))
            {
                if (context.ItemIdByAttributeId.ContainsKey(attr.Id))
                {
                    var itemId = context.ItemIdByAttributeId[attr.Id];
                    var val = PrepareAttributeValue(context, attr.Val);
                    context.ItemAttributes[itemId][attr.Id] = val;
                }
            }
            foreach (var deletedAttributeId in (saveDraft.AttributesDeleted ?? new Guid[] { }))
            {
                if (context.ItemIdByAttributeId.ContainsKey(deletedAttributeId))
                {
                    var itemId = context.ItemIdByAttributeId[deletedAttributeId];
                    // A deleted attribute keeps its slot with an empty value. For example, values
                    // "X; Y" become "X; " after deleting the second attribute.
                    context.ItemAttributes[itemId][deletedAttributeId] = "";
                }
            }
            var count = 0;
            foreach (var itemId in changedItemIds)
            {
                // Items added in this save are skipped and do not count toward the line limit.
                if (itemsJustAdded != null && itemsJustAdded.Contains(itemId))
                {
                    continue;
                }
                var key = Properties.Resources.Item_Changed.Format(context.ItemNames[itemId]);
                var val = string.Join("; ", context.ItemAttributes[itemId].Values.ToArray());
                CheckPropertyChange(detailLines, key, val, prevAttrValues[itemId], escapeHtml: false);
                // The counter is checked after the comparison, so up to six items are compared
                // before "..." is added and the method stops.
                if (count++ >= MAX_ITEMS_CHANGES)
                {
                    detailLines.Add("...");
                    return;
                }
            }
        }

        /// <summary>
        /// Reformats timestamp values through the context's audit date format and returns anything
        /// else as it is, or through the Format extension when escapeHtml is set.
        /// </summary>
        private static string PrepareAttributeValue(AuditTrailDetailsContext context, string val, bool escapeHtml = true)
        {
            // Only three exact ISO 8601 shapes are recognized: milliseconds, seven fraction
            // digits, or whole seconds, each with an offset or Z. A value without an offset is
            // read as UTC.
            if (DateTime.TryParseExact(val,
                new[] { "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffK", "yyyy'-'MM'-'dd'T'HH':'mm':'ss'.'fffffffK", "yyyy'-'MM'-'dd'T'HH':'mm':'ssK" },
                CultureInfo.InvariantCulture,
                DateTimeStyles.AssumeUniversal,
                out var dateTimeVal))
            {
                return dateTimeVal.ToAuditDetailsString(context, false);
            }
            else
            {
                // Values that are not dates, such as plain text or numbers, pass through; no other
                // conversion is attempted.
                return escapeHtml ? "{0}".Format(val) : val;
            }
        }

        /// <summary>
        /// Registers each new folder's name and parent, then lists their full paths on one line.
        /// Folders without a name are skipped and not registered.
        /// </summary>
        private static void CreateFoldersAddedLine(AuditTrailDetailsContext context, List<string> detailLines, ICollection<BRIRIBEX.Audit.SaveDraft.CreatedFolder> foldersAdded)
        {
            if (foldersAdded == null || !foldersAdded.Any())
            {
                return;
            }
            var folderPaths = new List<string>();
            foreach (var folder in foldersAdded)
            {
                // A folder's parent must already be registered, from this list or an earlier save,
                // for its name to appear in the path.
                if (!string.IsNullOrEmpty(folder.Name))
                {
                    context.FolderNames[folder.Id] = folder.Name;
                    // A folder without a parent is a root, so its path stops at its own name.
                    if (folder.ParentId != null)
                    {
                        context.FolderParents[folder.Id] = folder.ParentId.Value;
                    }
                    folderPaths.Add(CreateFolderPath(context, folder.Id));
                }
            }
            if (folderPaths.Any())
            {
                detailLines.Add(Properties.Resources.History_FoldersCreated.Format(string.Join(", ", folderPaths.ToArray())));
            }
        }

        /// <summary>
        /// Joins the current known paths of the given folders with ", ".
        /// </summary>
        private static string GetFolderPaths(AuditTrailDetailsContext context, ICollection<Guid> folderIds)
        {
            return string.Join(", ", folderIds.Select(id => CreateFolderPath(context, id)));
        }

        /// <summary>
        /// Builds a "/"-separated path by walking parent links upward and prepending each name. For
        /// example, C with parent B and B with parent A gives "A/B/C". An unregistered folder gives
        /// an empty string.
        /// </summary>
        private static string CreateFolderPath(AuditTrailDetailsContext context, Guid folderGuid)
        {
            var pathElements = new LinkedList<string>();

            // The walk stops at an empty id or at the first folder whose name is not registered.
            while (Guid.Empty != folderGuid && context.FolderNames.ContainsKey(folderGuid))
            {
                pathElements.AddFirst(context.FolderNames[folderGuid]);
                folderGuid = context.FolderParents.ContainsKey(folderGuid) ? context.FolderParents[folderGuid] : Guid.Empty;
            }
            return string.Join("/", pathElements.ToArray());
        }

        /// <summary>
        /// Follows the same first-save-or-diff pattern as the package draft overload, but for RFIs.
        /// The question and custom properties are tracked through context.LastSavedRFIQuestion and
        /// context.PackageProperties.
        /// </summary>
        private static string CreateSaveDraftDetails(BRIRIBEX.Audit.SaveRFIDraft saveDraft, AuditTrailDetailsContext context)
        {
            var detailLines = new List<string>();

            // Null means no RFI draft save has been seen yet, so the whole content is listed.
            if (context.LastSavedRFIState == null)
            {
                // A template opening line needs both a template type and a template id; copies use
                // the template wording and other types the forwarded wording.
                if (saveDraft.TemplateType != BRIRIBEX.Audit.SaveDraft.UsedTemplateType.NoTemplate && saveDraft.TemplateId != null)
                {
                    var historyKey = Properties.Resources.History_NewDraftForwarded;
                    if (saveDraft.TemplateType == BRIRIBEX.Audit.SaveDraft.UsedTemplateType.CopyIncoming || saveDraft.TemplateType == BRIRIBEX.Audit.SaveDraft.UsedTemplateType.CopyOutgoing)
                    {
                        historyKey = Properties.Resources.History_NewDraftFromTemplate;
                    }
                    detailLines.Add(historyKey.Format(saveDraft.TemplateSubject, saveDraft.TemplateCode));
                }
                else
                {
                    detailLines.Add(Properties.Resources.History_NewDraft);
                }
                if (saveDraft.RecipientsCreated != null && saveDraft.RecipientsCreated.Count > 0)
                {
                    detailLines.Add(Properties.Resources.History_RecipientsAdded.Format(GetRecipientNames(saveDraft.RecipientsCreated)));
                }
                if (saveDraft.AttachementsCreated != null && saveDraft.AttachementsCreated.Count > 0)
                {
                    detailLines.Add(Properties.Resources.History_AttachmentsCreated.Format(string.Join(", ", saveDraft.AttachementsCreated.Select(a => a.Name).ToArray())));
                }
                if (saveDraft.Package != null && !string.IsNullOrWhiteSpace(saveDraft.Package.Name))
                {
                    detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Subject, saveDraft.Package.Name));
                }
                // A single created question becomes the baseline for later question diffs; with
                // several questions nothing is recorded.
                if (saveDraft.QuestionsCreated != null && saveDraft.QuestionsCreated.Count == 1)
                {
                    context.LastSavedRFIQuestion = saveDraft.QuestionsCreated.First();
                    if (!string.IsNullOrWhiteSpace(context.LastSavedRFIQuestion.Text))
                    {
                        detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Question, context.LastSavedRFIQuestion.Text));
                    }
                    if (!string.IsNullOrWhiteSpace(context.LastSavedRFIQuestion.FoundBy) && context.LastSavedRFIQuestion.FoundDate != null)
                    {
                        detailLines.Add(string.Format(Properties.Resources.History_IdentifiedBy_On, "{0}".Format(context.LastSavedRFIQuestion.FoundBy), context.LastSavedRFIQuestion.FoundDate.Value.ToAuditDetailsString(context, dateOnly: false)));
                    }
                    var priorityLabel = GetPriorityLabel(context.LastSavedRFIQuestion.Priority);
                    if (priorityLabel != null)
                    {
                        detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Priority, priorityLabel));
                    }
                }
                if (saveDraft.Package != null && !string.IsNullOrWhiteSpace(saveDraft.Package.ClassificationLabel))
                {
                    detailLines.Add("{0}: {1}".Format(Properties.Resources.Prop_Classification, saveDraft.Package.ClassificationLabel));
                }
                // Passing context.PackageProperties here fills the property history, so later
                // saves report only changed properties.
                if(saveDraft.Package != null && saveDraft.Package.Properties != null && saveDraft.Package.Properties.Any())
                {
                    CheckPackagePropertiesChanges(context.LogScope, detailLines, saveDraft.Package.Properties, context.PackageProperties, context.EBStorageSettings);
                }
            }
            else
            {
                if (saveDraft.Package != null)
                {
                    CheckPropertyChange(detailLines, Properties.Resources.Prop_Subject, saveDraft.Package.Name, context.LastSavedRFIState.Package.Name);
                    CheckPropertyChange(detailLines, Properties.Resources.Prop_Code, saveDraft.Package.Code, context.LastSavedRFIState.Package.Code);
                    CheckPropertyChange(detailLines, Properties.Resources.Prop_Comments, saveDraft.Package.Comment, context.LastSavedRFIState.Package.Comment);
                    CheckPropertyChange(detailLines, Properties.Resources.Prop_Classification, saveDraft.Package.ClassificationLabel, context.LastSavedRFIState.Package.ClassificationLabel);
                    CheckAcknowledgeDueChange(context, detailLines, saveDraft.Package, context.LastSavedRFIState.Package);
                    CheckResponseDueChange(context, detailLines, saveDraft.Package, context.LastSavedRFIState.Package);
                }
                if (saveDraft.RecipientsCreated != null && saveDraft.RecipientsCreated.Count > 0)
                {
                    detailLines.Add(Properties.Resources.History_RecipientsAdded.Format(GetRecipientNames(saveDraft.RecipientsCreated)));
                }
                if (saveDraft.RecipientsUpdated != null && saveDraft.RecipientsUpdated.Count > 0)
                {
                    detailLines.Add(Properties.Resources.History_RecipientsUpdated.Format(GetRecipientNames(saveDraft.RecipientsUpdated.Select(r => r.Id), context)));
                }
                if (saveDraft.RecipientsDeleted != null && saveDraft.RecipientsDeleted.Count > 0)
                {
                    detailLines.Add(Properties.Resources.History_RecipientsRemoved.Format(GetRecipientNames(saveDraft.RecipientsDeleted, context)));
                }
                if (saveDraft.AttachementsCreated != null && saveDraft.AttachementsCreated.Count > 0)
                {
                    detailLines.Add(Properties.Resources.History_AttachmentsCreated.Format(string.Join(", ", saveDraft.AttachementsCreated.Select(a => a.Name).ToArray())));
                }
                if (saveDraft.AttachementsDeleted != null && saveDraft.AttachementsDeleted.Count > 0)
                {
                    detailLines.Add(Properties.Resources.History_AttachmentsDeleted.Format(string.Format(Properties.Resources.History_0_Files, saveDraft.AttachementsDeleted.Count)));
                }
                // Question changes are diffed only when exactly one question was updated and a
                // previous question is known.
                if (saveDraft.QuestionsUpdated != null && saveDraft.QuestionsUpdated.Count == 1 && context.LastSavedRFIQuestion != null)
                {
                    var updateQuestion = saveDraft.QuestionsUpdated.First();

                    CheckPropertyChange(detailLines, Properties.Resources.Prop_Question, updateQuestion.Text, context.LastSavedRFIQuestion.Text);
                    CheckPropertyChange(detailLines, Properties.Resources.Prop_Issue_Found_By, updateQuestion.FoundBy, context.LastSavedRFIQuestion.FoundBy);
                    var oldvalue = context.LastSavedRFIQuestion.FoundDate.HasValue ? context.LastSavedRFIQuestion.FoundDate.Value.ToAuditDetailsString(context, dateOnly: false) : "";
                    var newvalue = updateQuestion.FoundDate.HasValue ? updateQuestion.FoundDate.Value.ToAuditDetailsString(context, dateOnly: false) : "";
                    // Dates are formatted before comparison, and a missing date becomes an empty
                    // string, so adding or removing a date shows as a change.
                    CheckPropertyChange(detailLines, Properties.Resources.Prop_Date_Found, newvalue, oldvalue, false);
                    CheckPropertyChange(detailLines, Properties.Resources.Prop_Priority, GetPriorityLabel(updateQuestion.Priority), GetPriorityLabel(context.LastSavedRFIQuestion.Priority));

                    // The updated question replaces the baseline for the next save.
                    context.LastSavedRFIQuestion = updateQuestion;
                }
                if (saveDraft.Package != null && saveDraft.Package.Properties != null && saveDraft.Package.Properties.Any())
                {
                    CheckPackagePropertiesChanges(context.LogScope, detailLines, saveDraft.Package.Properties, context.PackageProperties, context.EBStorageSettings);
                }
            }

            // A save without package data leaves the previous baseline in place.
            if (saveDraft.Package != null)
            {
                context.LastSavedRFIState = saveDraft;
            }

            // Registers created recipients by id, as the package draft overload does, for the
            // update and delete lines of later saves.
            if (saveDraft.RecipientsCreated != null)
            {
                foreach (var recipient in saveDraft.RecipientsCreated)
                {
                    context.RecipientNames[recipient.Id] = recipient.Recipient.Email;
                }
            }

            return string.Join(Environment.NewLine, detailLines.ToArray());
        }

        /// <summary>
        /// Returns null for any priority without a label. CheckPropertyChange treats null against
        /// null as unchanged.
        /// </summary>
        private static string GetPriorityLabel(PackageQuestionPriority packageQuestionPriority)
        {
            switch (packageQuestionPriority)
            {
                case PackageQuestionPriority.High:
                    return Properties.Resources.Priority_High;
                case PackageQuestionPriority.Medium:
                    return Properties.Resources.Priority_Medium;
                case PackageQuestionPriority.Low:
                    return Properties.Resources.Priority_Low;
                default:
                    return null;
            }
        }

        /// <summary>
        /// Compares the acknowledge due settings as a whole. If the type, date or day count
        /// differs, one line shows both settings formatted by CreateDateValue. A reminder day
        /// change gets its own line.
        /// </summary>
        private static void CheckAcknowledgeDueChange(AuditTrailDetailsContext context, List<string> detailLines, BRIRIBEX.Audit.OutgoingPackageDraft newValues, BRIRIBEX.Audit.OutgoingPackageDraft oldValues)
        {
            if (newValues.AcknowledgeDueActiveType != oldValues.AcknowledgeDueActiveType
                    || newValues.AcknowledgeDueDate != oldValues.AcknowledgeDueDate
                    || newValues.AcknowledgeDueDaysAfterIssue != oldValues.AcknowledgeDueDaysAfterIssue)
            {
                CheckPropertyChange(
                    detailLines,
                    Properties.Resources.Label_Ack_Due_Date,
                    CreateDateValue(context, Properties.Resources.Label_0_Days_After_Issue,
                        newValues.AcknowledgeDueActiveType, newValues.AcknowledgeDueDate,
                        newValues.AcknowledgeDueDaysAfterIssue),
                    CreateDateValue(context, Properties.Resources.Label_0_Days_After_Issue,
                        oldValues.AcknowledgeDueActiveType, oldValues.AcknowledgeDueDate,
                        oldValues.AcknowledgeDueDaysAfterIssue), escapeHtml: false);
            }
            // Reminder counts are formatted through the days-before-due text before comparison.
            if (newValues.AcknowledgeDueReminderDaysCount != oldValues.AcknowledgeDueReminderDaysCount)
            {
                CheckPropertyChange(detailLines, Properties.Resources.Label_Ack_Reminder, Properties.Resources.Label_0_Days_Before_Due.Format(newValues.AcknowledgeDueReminderDaysCount.ToString()), Properties.Resources.Label_0_Days_Before_Due.Format(oldValues.AcknowledgeDueReminderDaysCount.ToString()));
            }
        }

        /// <summary>
        /// The issue due date is always a concrete date, so CreateDateValue gets the ConcreteDate
        /// type and an empty day text.
        /// </summary>
        private static void CheckIssueDateChange(AuditTrailDetailsContext context, List<string> detailLines, BRIRIBEX.Audit.OutgoingPackageDraft newValues, BRIRIBEX.Audit.OutgoingPackageDraft oldValues)
        {
            if (newValues.IssueDueDate != oldValues.IssueDueDate)
            {
                CheckPropertyChange(
                    detailLines,
                    Properties.Resources.Label_Issue_Date,
                    CreateDateValue(context, "", BRIRIBEX.Model.Enum.ActiveDueDateType.ConcreteDate,
                        newValues.IssueDueDate, null),
                    CreateDateValue(context, "", BRIRIBEX.Model.Enum.ActiveDueDateType.ConcreteDate,
                        oldValues.IssueDueDate, null), escapeHtml: false);
            }
            if (newValues.IssueDueReminderDaysCount != oldValues.IssueDueReminderDaysCount)
            {
                CheckPropertyChange(detailLines, Properties.Resources.Label_Issue_Reminder, Properties.Resources.Label_0_Days_Before_Due.Format(newValues.IssueDueReminderDaysCount.ToString()), Properties.Resources.Label_0_Days_Before_Due.Format(oldValues.IssueDueReminderDaysCount.ToString()), escapeHtml: false);
            }
        }

        /// <summary>
        /// Same rules as the acknowledge check, applied to the response due settings.
        /// </summary>
        private static void CheckResponseDueChange(AuditTrailDetailsContext context, List<string> detailLines, BRIRIBEX.Audit.OutgoingPackageDraft newValues, BRIRIBEX.Audit.OutgoingPackageDraft oldValues)
        {
            if (newValues.ResponseDueActiveType != oldValues.ResponseDueActiveType
                    || newValues.ResponseDueDate != oldValues.ResponseDueDate
                    || newValues.ResponseDueDaysAfterIssue != oldValues.ResponseDueDaysAfterIssue)
            {
                CheckPropertyChange(
                    detailLines,
                    Properties.Resources.Label_Response_Due_Date,
                    CreateDateValue(context, Properties.Resources.Label_0_Days_After_Issue,
                        newValues.ResponseDueActiveType, newValues.ResponseDueDate,
                        newValues.ResponseDueDaysAfterIssue),
                    CreateDateValue(context, Properties.Resources.Label_0_Days_After_Issue,
                        oldValues.ResponseDueActiveType, oldValues.ResponseDueDate,
                        oldValues.ResponseDueDaysAfterIssue), escapeHtml: false);
            }
            if (newValues.ResponseDueReminderDaysCount != oldValues.ResponseDueReminderDaysCount)
            {
                CheckPropertyChange(detailLines, Properties.Resources.Label_Response_Reminder, Properties.Resources.Label_0_Days_Before_Due.Format(newValues.ResponseDueReminderDaysCount.ToString()), Properties.Resources.Label_0_Days_Before_Due.Format(oldValues.ResponseDueReminderDaysCount.ToString()));
            }
        }

        /// <summary>
        /// Formats a due setting as a date or as "N days after issue". It returns "?" when the type
        /// is missing, or when the field that type needs is missing.
        /// </summary>
        private static string CreateDateValue(AuditTrailDetailsContext context, string daysBeforeText, BRIRIBEX.Model.Enum.ActiveDueDateType? dueDateType, DateTime? dueDate, int? daysAfterIssue)
        {
            if (!dueDateType.HasValue)
            {
                return "?";
            }
            bool isCalendar = dueDateType.Value == BRIRIBEX.Model.Enum.ActiveDueDateType.ConcreteDate;
            // && binds tighter than ||, so this reads as (calendar and no date) or (not calendar
            // and no day count).
            if (isCalendar && dueDate == null || !isCalendar && daysAfterIssue == null)
            {
                return "?";
            }
            if (isCalendar)
            {
                return dueDate.Value.ToAuditDetailsString(context, dateOnly: true);
            }
            else
            {
                return daysBeforeText.Format(daysAfterIssue.Value.ToString());
            }
        }


        /// <summary>
        /// Adds a change line only when the strings differ. The comparison is ordinal, so null
        /// against an empty string counts as a change. escapeHtml chooses between the Format
        /// extension and String.Format.
        /// </summary>
        private static void CheckPropertyChange(List<string> detailLines, string propertyName, string newValue, string oldValue, bool escapeHtml = true)
        {
            if (newValue != oldValue)
            {
                if (escapeHtml)
                {
                    detailLines.Add(Properties.Resources.History_PropertyChange.Format(propertyName, newValue, oldValue));
                }
                else
                {
                    detailLines.Add(String.Format(Properties.Resources.History_PropertyChange, propertyName, newValue, oldValue));
                }
            }
        }

        /// <summary>
        /// Resolves recipient ids to registered emails. Unknown ids are counted and summarized in
        /// one trailing entry; for example, two known ids and one unknown id give two emails
        /// followed by the unknown text formatted with "1".
        /// </summary>
        private static string GetRecipientNames(IEnumerable<Guid> recipientIds, AuditTrailDetailsContext context)
        {
            var names = new List<string>();
            var unknownCount = 0;
            foreach (var id in recipientIds)
            {
                if (context.RecipientNames.ContainsKey(id))
                {
                    names.Add(context.RecipientNames[id]);
                }
                else
                {
                    unknownCount++;
                }
            }
            if (unknownCount > 0)
            {
                names.Add(Properties.Resources.History_UnknownRecipients.Format(unknownCount.ToString()));
            }
            return string.Join(", ", names.ToArray());
        }

        /// <summary>
        /// Shows each outgoing recipient's email, followed by optional parenthetical additional
        /// reviewers and comment.
        /// </summary>
        private static string GetRecipientNames(IEnumerable<BRIRIBEX.Audit.OutgoingPackageRecipient> collection)
        {
            return string.Join(", ", collection.Select(r =>
            {
                var text = r.Recipient.Email;
                if (r.AdvisoryRecipients != null && r.AdvisoryRecipients.Any())
                {
                    text += string.Format(" ({0}: {1})", Properties.Resources.Prop_AdditionalReviewers, string.Join(", ", r.AdvisoryRecipients.Select(x => x.Email)));
                }
                if (r.Comment.HasValue())
                {
                    text += string.Format(" ({0}: {1})", Properties.Resources.Prop_Comments, r.Comment);
                }
                return text;
            }
            ).ToArray());
        }

        /// <summary>
        /// Entry point. It creates a fresh context for one history and returns the finished list of
        /// records.
        /// </summary>
        public static IEnumerable<AuditTrailRecord> CreateModel(ILogContext logScope, IEnumerable<GetAuditResponse.AuditRecord> auditTrailRows, bool isExporting, IDictionary<Guid, EBStorageSettings> ebSettings)
        {
            AuditTrailDetailsContext context = new AuditTrailDetailsContext()
            {
                EBStorageSettings = ebSettings,
                LogScope = logScope,
                IsExporting = isExporting
            };

            // Sorting by time first is required because each row's details depend on context built
            // from earlier rows. The ToList forces every row to be processed once; the null
            // records are then dropped and the rest are ordered newest first by sort key.
            return auditTrailRows
                .OrderBy(row => row.Time)
                .Select(a => CreateAuditTrailRow(a, context))
                .Where(record => record != null)
                .OrderByDescending(record => record.TimeSortKey)
                .ToList();
        }
    }
}
