/*
 * Turns package list items returned by the web service into dashboard info records, and fetches or
 * notifies project participants through the WSG client. Draft and incoming items are mapped by
 * separate builders. Each builder picks a status from the item's issue or lifecycle fields, copies
 * identifying fields and stops early for creator-only confidential packages. The incoming builder
 * also computes overdue, response and RFI state. The participant methods log a scope, call one
 * service operation and wrap each result in PWTrExternalPerson, keeping only entries whose
 * capability flag allows the requested role.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed
{
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using Bentley.Bts.Utilities.AsyncBridge;
    using Bentley.Connect.Client.Connectivity.Session;
    using BRIRIBEX.Model.Enum;
    using BTSTypes;
    using BTSTypes.Objects;
    using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;
    using WSGSharp;

    /// <summary>
    ///     The transmittals library class used to establish the connection with the webservice and to operate the client
    ///     methods.
    /// </summary>
    public partial class TransmittalLibrary
    {
        /// <summary>
        /// Builds dashboard info for a draft. The issue status alone selects the transmittal status
        /// and draft issuing state passed to the constructor. Identity fields are then copied,
        /// followed by the detail fields unless access is creator-only.
        /// </summary>
        private PWTransmittalDashboardInfo GetDraftPackageInfo(string bcKey, DraftPackageListItem package, PackageType packageType)
        {
            // Only Submittal and Distribution count as distribution packages; Transmittal and any
            // other type give false.
            var isDistributionPackage = packageType == PackageType.Submittal || packageType == PackageType.Distribution;
            PWTransmittalDashboardInfo res;
            switch (package.IssueStatus)
            {
                case IssueStatus.Issuing:
                    res = new PWTransmittalDashboardInfo(
                        TransmittalStatuses.DispatchInProgress,
                        DraftIssuingStates.PackingIssuingInProgress,
                        isDistributionPackage);
                    break;
                case IssueStatus.SendingForReview:
                    res = new PWTransmittalDashboardInfo(
                        TransmittalStatuses.Draft,
                        DraftIssuingStates.SentForReview,
                        isDistributionPackage);
                    break;
                case IssueStatus.ReceivingForReview:
                    res = new PWTransmittalDashboardInfo(
                        TransmittalStatuses.Draft,
                        DraftIssuingStates.ReceivedForReview,
                        isDistributionPackage);
                    break;
                // A draft that is not issued shows ReturnedForRevision only when its review state
                // says so; otherwise it has no issuing state.
                case IssueStatus.NotIssued:
                    res = new PWTransmittalDashboardInfo(
                        TransmittalStatuses.Draft,
                        package.ReviewState == DraftReviewState.ReturnedForRevision ?
                            DraftIssuingStates.ReturnedForRevision : DraftIssuingStates.None,
                        isDistributionPackage);
                    break;
                // Any issue status not listed above falls back to Draft with no issuing state.
                default:
                    res = new PWTransmittalDashboardInfo(
                        TransmittalStatuses.Draft,
                        DraftIssuingStates.None,
                        isDistributionPackage);
                    break;
            }

            res.PackageDirection = PackageDirection.Draft;
            // Id and PwTrGuid both take the package Id.
            res.Id = package.Id;
            res.PwTrGuid = package.Id;
            res.Code = package.Code;
            res.Name = package.Subject;
            res.ConfidentialPackageAccess = package.ConfidentialPackageAccess;

            // For creator-only confidential packages only direction, ids, code, name and access
            // level are set. Classification, dates, purpose and owner flag keep whatever the
            // constructor gave them.
            if (package.ConfidentialPackageAccess == ConfidentialPackageAccess.CreatorOnly)
            {
                return res;
            }

            res.Classification = package.ClassificationLabel;
            res.BentleyConnectKey = bcKey;
            res.CreatedDate = package.CreatedDate;
            res.PurposeName = this.GetPackagePurposeName(packageType, package.Purpose);
            res.AcknowledgeDueActiveType = package.AcknowledgeDueActiveType;
            res.AcknowledgeDueDate = package.AcknowledgeDueDate;
            res.AcknowledgeDueDaysAfterIssue = package.AcknowledgeDueDaysAfterIssue;
            res.ResponseDueActiveType = package.ResponseDueActiveType;
            res.ResponseDueDate = package.ResponseDueDate;
            res.ResponseDueDaysAfterIssue = package.ResponseDueDaysAfterIssue;
            res.IsOwner = package.Owned;

            // PlannedIssueStatus is read only for transmittals, so other package types never touch
            // it.
            if (packageType == PackageType.Transmittal)
            {
                res.IssueDate = package.PlannedIssueStatus.DueDate;
            }

            return res;
        }

        /// <summary>
        /// Transmittals show their stored purpose text. Every other type shows its enum name, e.g.
        /// PackageType.Submittal gives "Submittal" whatever the purpose string holds.
        /// </summary>
        private string GetPackagePurposeName(PackageType packageType, string packagePurpose)
        {
            if (packageType == PackageType.Transmittal)
            {
                return packagePurpose;
            }

            return packageType.ToString();
        }

        /// <summary>
        /// Builds dashboard info for an incoming package. It picks a lifecycle status, copies
        /// identity fields and stops early for creator-only access. It then fills acknowledgement,
        /// response, overdue and, for non-transmittals, RFI fields, and records the issuer as the
        /// only recipient entry.
        /// </summary>
        private PWTransmittalDashboardInfo GetIncomingPackageInfo(string bcKey, IncomingPackageListItem package, PackageType packageType)
        {
            var isDistributionPackage = packageType == PackageType.Submittal || packageType == PackageType.Distribution;

            PWTransmittalDashboardInfo res;
            // The checks run in order archived, recalled, rejected. An archived package that was
            // also recalled is therefore reported as Archived, and a package with none of these
            // flags becomes Submittal.
            if (package.IsArchived)
            {
                res = new PWTransmittalDashboardInfo(TransmittalStatuses.Archived, isDistributionPackage);
            }
            else if (package.RecallDate != null)
            {
                res = new PWTransmittalDashboardInfo(TransmittalStatuses.Recalled, isDistributionPackage);
            }
            else if (package.RejectedDate != null)
            {
                res = new PWTransmittalDashboardInfo(TransmittalStatuses.Rejected, isDistributionPackage);
            }
            else
            {
                res = new PWTransmittalDashboardInfo(TransmittalStatuses.Submittal, isDistributionPackage);
            }

            res.PackageDirection = PackageDirection.Incoming;
            res.Id = package.Id;
            res.PwTrGuid = package.Id;
            res.Code = package.Code;
            res.Name = package.Subject;
            res.ConfidentialPackageAccess = package.ConfidentialPackageAccess;

            if (package.ConfidentialPackageAccess == ConfidentialPackageAccess.CreatorOnly)
            {
                return res;
            }

            res.Classification = package.ClassificationLabel;
            res.BentleyConnectKey = bcKey;
            res.PurposeName = this.GetPackagePurposeName(packageType, package.PurposeName);
            res.AcknowledgeDueDate = package.PackageAcknowledgeStatus.DueDate;
            // Missing reminder day counts default to 2 here. IsPackageOverdue applies its own
            // default of 1 to the same fields.
            res.AcknowledgeDueReminderDays = package.PackageAcknowledgeStatus.ReminderDaysCount ?? 2;
            res.ResponseDueDate = package.PackageResponseStatus.DueDate;
            res.ResponseDueReminderDays = package.PackageResponseStatus.ReminderDaysCount ?? 2;
            res.CreatedDate = package.IssuedDate;
            res.RequiredAcknowledgeCount = package.AcknowledgementsExpected;
            res.RespondersCount = package.ResponsesExpected;
            // True only for an additional responder whose extra action is either still required or
            // already completed.
            res.IsAdditional =
                package.CurrentUserResponseStatus.AdditionalResponder &&
                (package.CurrentUserResponseStatus.IsAdditionalActionRequired || package.CurrentUserResponseStatus.IsCompleted);
            // DateTime.MinValue marks "no advisory due date". Both branches of the package type
            // check below overwrite this value.
            res.AdvisoryResponseDueDate =
                res.IsAdditional ? package.CurrentUserResponseStatus.DueDate : DateTime.MinValue;
            // Acknowledgement flags count only for direct assignees; being in CC alone leaves both
            // false.
            res.IsAckRequired = package.AssignedToMe && package.CurrentUserAcknowledgeStatus.IsRequired;
            res.IsAcknowledged = package.AssignedToMe && package.CurrentUserAcknowledgeStatus.IsCompleted;
            res.NumberAcknowledged = package.AcknowledgementsSent;
            res.IsResponseRequired = package.CurrentUserResponseStatus.IsRequired;
            res.IsResponded = package.CurrentUserResponseStatus.IsCompleted;
            // For an assignee this is their own response progress. For others it is package-wide:
            // partial responses only. For example, 1 of 3 sent gives true, while 0 of 3 and 3 of 3
            // give false.
            res.IsInProgress = package.AssignedToMe ?
                package.CurrentUserResponseStatus.IsInProgress :
                package.ResponsesSent != package.ResponsesExpected && package.ResponsesSent > 0;
            res.NumberResponded = package.ResponsesSent;
            // CC recipients count as assigned for display, unlike the acknowledgement flags above.
            res.IsAssignedToMe = package.AssignedToMe || package.InCc;
            // Must run after the constructor, because the overdue check reads the status chosen
            // above to exclude recalled and rejected packages.
            res.IsOverdue = this.IsPackageOverdue(res.TransmittalStatus, package);
            res.CanUseContent = package.PackageContentStatus.CanUseContent;
            res.IsApprovalRequested = package.CurrentUserApprovalStatus.IsRequired;

            // Transmittals show the user's due date whenever they are an additional responder,
            // without the action-required or completed condition used for IsAdditional. Other
            // types always show the user's due date.
            if (packageType == PackageType.Transmittal)
            {
                res.AdvisoryResponseDueDate = package.CurrentUserResponseStatus.AdditionalResponder ? package.CurrentUserResponseStatus.DueDate : DateTime.MinValue;
            }
            else
            {
                res.RFIResponseOverdue = package.ResponseOverdue;
                res.AdvisoryResponseDueDate = package.CurrentUserResponseStatus.DueDate;
                // The cycle is clamped to at least 1: 0 or a negative value becomes 1, while 3
                // stays 3.
                res.RFIResponseCycle = package.CurrentResponseCycle < 1 ? 1 : package.CurrentResponseCycle;

                var lastResponse = package.LastResponse;
                // A missing last response, status or date all mean NotSent. Only a response with
                // both a status and a date is converted, which makes Status.Value safe to read.
                if (lastResponse == null || lastResponse.Status == null || lastResponse.Date == null)
                {
                    res.RFIResponseState = RFIResponseStates.NotSent;
                }
                else
                {
                    res.RFIResponseState = this.ConvertLastResponseStatusToRFIResponseStates(lastResponse.Status.Value);
                }
            }

            // Holds a single entry describing who issued the package and their company name, not
            // the list of recipients.
            res.RecipientsInfo = new[]
            {
                this.GetRecipientInfo(
                    package.IssuedBy.Name,
                    package.IssuedBy.Surname,
                    package.IssuedBy.EmailAddress,
                    package.IssuedFromCompanyName)
            };
            res.ExternalPackageId = package.IssuedPackageCode;

            return res;
        }

        /// <summary>
        /// Treats a package as overdue once a required, incomplete acknowledgement or response is
        /// due within the reminder window, not only after the due date. Example: with 2 reminder
        /// days, a response due tomorrow already counts as overdue.
        /// </summary>
        private bool IsPackageOverdue(TransmittalStatuses status, IncomingPackageListItem package)
        {
            if (status == TransmittalStatuses.Recalled || status == TransmittalStatuses.Rejected)
            {
                return false;
            }

            // A missing reminder count gives a one-day window. Both sides are converted to UTC
            // before comparing.
            var acknowledgeRipple = TimeSpan.FromDays(package.PackageAcknowledgeStatus.ReminderDaysCount ?? 1);

            if (package.PackageAcknowledgeStatus.IsRequired && !package.PackageAcknowledgeStatus.IsCompleted
                && package.PackageAcknowledgeStatus.DueDate != null
                && package.PackageAcknowledgeStatus.DueDate.Value.ToUniversalTime() < DateTime.Now.ToUniversalTime() + acknowledgeRipple)
            {
                return true;
            }

            var responseRipple = TimeSpan.FromDays(package.PackageResponseStatus.ReminderDaysCount ?? 1);

            // Inside an open response requirement, the current user's own revision due date is
            // checked as well. This applies when they are an additional responder with action
            // still pending, and it uses the same response window.
            if (package.PackageResponseStatus.IsRequired && !package.PackageResponseStatus.IsCompleted)
            {
                if (package.PackageResponseStatus.DueDate != null
                    && package.PackageResponseStatus.DueDate.Value.ToUniversalTime() < DateTime.Now.ToUniversalTime() + responseRipple)
                {
                    return true;
                }

                var isRevisionRequired = package.CurrentUserResponseStatus.AdditionalResponder &&
                                         package.CurrentUserResponseStatus.IsAdditionalActionRequired &&
                                         !package.CurrentUserResponseStatus.IsCompleted;
                if (isRevisionRequired && package.CurrentUserResponseStatus.DueDate != null
                    && package.CurrentUserResponseStatus.DueDate.Value.ToUniversalTime() < DateTime.Now.ToUniversalTime() + responseRipple)
                {
                    return true;
                }
            }

            return false;
        }

        /// <summary>
        /// Same rules as the incoming overload for recalled, rejected, acknowledgement and response
        /// checks, but without the per-user revision check, since only package-level statuses are
        /// read.
        /// </summary>
        private bool IsPackageOverdue(TransmittalStatuses status, OutgoingPackageListItem package)
        {
            if (status == TransmittalStatuses.Recalled || status == TransmittalStatuses.Rejected)
            {
                return false;
            }

            var acknowledgeRipple = TimeSpan.FromDays(package.PackageAcknowledgeStatus.ReminderDaysCount ?? 1);

            if (package.PackageAcknowledgeStatus.IsRequired && !package.PackageAcknowledgeStatus.IsCompleted
                && package.PackageAcknowledgeStatus.DueDate != null
                && package.PackageAcknowledgeStatus.DueDate.Value.ToUniversalTime() < DateTime.Now.ToUniversalTime() + acknowledgeRipple)
            {
                return true;
            }

            var responseRipple = TimeSpan.FromDays(package.PackageResponseStatus.ReminderDaysCount ?? 1);

            if (package.PackageResponseStatus.IsRequired && !package.PackageResponseStatus.IsCompleted
                && package.PackageResponseStatus.DueDate != null
                && package.PackageResponseStatus.DueDate.Value.ToUniversalTime() < DateTime.Now.ToUniversalTime() + responseRipple)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Sends an invitation to link an external user to the project. Email and subject must be
        /// non-blank; body is passed as given. The ArgumentException is thrown before any lookup or
        /// service call.
        /// </summary>
        public PWTrExternalPerson InviteExternalUser(ILogContext logScope, int projectId, string email, string subject, string body)
        {
            if (string.IsNullOrWhiteSpace(email) || string.IsNullOrWhiteSpace(subject))
            {
                throw new ArgumentException("no email or subject");
            }

            // The service receives the id returned by GetExistingBcProjectId, not the numeric
            // project id.
            var bcProjectId = this.GetExistingBcProjectId(projectId);

            LogContextHelper.CreatePWProjectScope(logScope, "InviteExternalUser", projectId).Log("Client.Operations.InitiateLinkProjects ({0})", bcProjectId);
            // The email is trimmed so surrounding spaces do not reach the service.
            var projectLinkOrInvite = this.m_wsgClient.Operations.InitiateLinkProjects(bcProjectId, email.Trim(), subject, body);
            return new PWTrExternalPerson(projectLinkOrInvite);
        }

        /// <summary>
        /// The service call runs immediately, but the Select projection is deferred.
        /// PWTrExternalPerson objects are created on each enumeration, which is why the public
        /// callers materialise the result with ToArray or ToLookup.
        /// </summary>
        private IEnumerable<PWTrExternalPerson> GetExternalProjectParticipantsInternal(ILogContext logScope, int projectId, bool includeMyself, string pattern)
        {
            var bcProjectId = this.GetExistingBcProjectId(projectId);
            var scope = LogContextHelper.CreatePWProjectScope(logScope, "GetExternalProjectParticipants", projectId);
            scope.Log("Client.Operations.GetPossibleRecipients ({0})", bcProjectId);

            // The call receives both the id from GetExistingBcProjectId and the value GetProjectId
            // derives from it, along with the self-inclusion flag and search pattern.
            var possibleRecipients = this.m_wsgClient.Operations.GetPossibleRecipients(
                bcProjectId, this.GetProjectId(logScope, bcProjectId), includeMyself, pattern);

            return possibleRecipients.Select(x => new PWTrExternalPerson(x));
        }

        public PWTrExternalPerson[] GetExternalProjectParticipants(ILogContext logScope, int projectId, string pattern, bool includeMyself)
        {
            return this.GetExternalProjectParticipantsInternal(logScope, projectId, includeMyself, pattern).ToArray();
        }

        public IEnumerable<Guid> GetSuggestedPackageRecipientsToNotify(
            ILogContext logScope, int projectId, PackageId packageId, bool isSubmittal)
        {
            var log = LogContextHelper.CreatePWProjectScope(logScope, "GetSuggestedPackageRecipientsToNotify", projectId);
            log.Log("SharedPackageSavedUsers.GetAll ({0}:{1})", packageId.BentleyConnectKey, packageId.Id);
            // A false isSubmittal selects Distribution; no other direction type can be requested.
            var type = isSubmittal ? PackageDirectionType.Submittal : PackageDirectionType.Distribution;

            // The filter compares the saved participant's package type and the requested direction
            // through their integer values. It keeps only saved participants that are still
            // active.
            var items = this.m_wsgClient.SharedPackageSavedUsers.GetAll(
                packageId.BentleyConnectKey, x => new { x, x.SavedParticipant },
                x => (int)x.PackageType == (int)type && x.SavedParticipant.IsActive);

            // Returns a deferred sequence of the saved participants' ids, which are suggested for
            // notification.
            return items.Select(s => s.SavedParticipant.Id);
        }

        /// <summary>
        /// Asks the service to email a share notification with the comment to the given user ids.
        /// The direction type follows isSubmittal in the same way as the suggestion method.
        /// </summary>
        public void NotifyPackageRecipientsViaEmail(ILogContext logScope, PackageId packageId, IEnumerable<Guid> usersToNotify,
            string comment, bool isSubmittal)
        {
            var scope = logScope.CreateScope("NotifyPackageRecipientsViaEmail ({0})", packageId);

            scope.Log("Operations.SendShareNotificationsOperation.Execute");
            this.m_wsgClient.Operations.SendShareNotificationsOperation.Execute(
                packageId.BentleyConnectKey,
                packageId.Id,
                comment,
                isSubmittal ? PackageDirectionType.Submittal : PackageDirectionType.Distribution,
                usersToNotify);
        }

        /// <summary>
        /// Keys participants by lower-cased email, so addresses differing only in case share one
        /// key and duplicates are grouped rather than rejected. A participant with a null email
        /// would make ToLower throw.
        /// </summary>
        public ILookup<string, PWTrExternalPerson> GetExternalProjectParticipantsLookup(ILogContext logScope, int projectId, bool includeMyself, string pattern)
        {
            return this.GetExternalProjectParticipantsInternal(logScope, projectId, includeMyself, pattern)
                .ToLookup(x => x.Email.ToLower(), x => x);
        }

        /// <summary>
        /// Only participants the service marks as able to act as additional reviewers are returned.
        /// </summary>
        public PWTrExternalPerson[] GetPossibleAdditionalReviewers(ILogContext logScope, string repositoryId, IEnumerable<Guid> responseIds)
        {
            logScope.Log("Client.Operations.GetPosibleAdditionalReviewers ({0})", repositoryId);
            var possibleRecipients = this.m_wsgClient.Operations.GetPosibleAdditionalReviewers(repositoryId, responseIds);
            return possibleRecipients.Where(x => x.CanActAsAdditionReviewer).Select(x => new PWTrExternalPerson(x)).ToArray();
        }

        /// <summary>
        /// Looks up possible reviewers for one response and keeps those flagged CanActAsReviewer.
        /// </summary>
        public PWTrExternalPerson[] GetPossibleAnswerReviewers(ILogContext logScope, string repositoryId, Guid responseId)
        {
            logScope.Log("Client.Operations.GetPossibleAnswerReviewersOperation ({0}, {1})", repositoryId, responseId);
            var possibleRecipients = this.m_wsgClient.Operations.GetPossibleAnswerReviewersOperation.Execute(repositoryId, responseId);
            return possibleRecipients.Where(x => x.CanActAsReviewer).Select(x => new PWTrExternalPerson(x)).ToArray();
        }

        /// <summary>
        /// The operation returns a container; only its Participants flagged CanActAsDelegate are
        /// returned.
        /// </summary>
        public PWTrExternalPerson[] GetPossibleDelegates(ILogContext logScope, string repositoryId, Guid incomingPackageRecipientId)
        {
            logScope.Log(
                "Client.Operations.GetPosibleIncomingPackageRecipientsDelegatesOperation.Execute ({0}, {1})",
                repositoryId, incomingPackageRecipientId);
            var possibleRecipients = this.m_wsgClient.Operations.GetPosibleIncomingPackageRecipientsDelegatesOperation.Execute(repositoryId, incomingPackageRecipientId);
            return possibleRecipients.Participants.Where(x => x.CanActAsDelegate).Select(x => new PWTrExternalPerson(x)).ToArray();
        }

        /// <summary>
        /// Looks up possible advisors for a response and keeps those flagged CanActAsAdvisor.
        /// </summary>
        public PWTrExternalPerson[] GetPossibleAdvisoryRecipients(ILogContext logScope, string repositoryId, Guid response)
        {
            logScope.Log("Client.Operations.GetPosibleAnswerAdvisors ({0}, {1})", repositoryId, response);
            var possibleRecipients = this.m_wsgClient.Operations.GetPosibleAnswerAdvisors(repositoryId, response);
            return possibleRecipients.Where(x => x.CanActAsAdvisor).Select(x => new PWTrExternalPerson(x)).ToArray();
        }
    }
}
