/*
 * Builds dashboard entries for incoming packages and answers participant and subtype questions
 * through the WSG client. GetIncomingPackageInfo chooses a status from the archive, recall and
 * rejection markers, then copies identity fields. For a confidential package the user cannot
 * access, it stops there; otherwise it fills in due dates, counts and per-user flags, using
 * GetPackagePurpose and IsPackageOverdue. The subtype, participant and reviewer methods call the
 * client and map each result to PWPackageSubtype or PWTrExternalPerson. Overloads that take an
 * integer project id first resolve the Bentley Connect key with GetExistingBcProjectId.
 */
using BRIRIBEX.Model.Enum;
using BTSTypes;
using BTSTypes.Objects;
using static BTSTypes.Operations;
using System;
using System.Collections.Generic;
using System.Linq;
using TransmittalTypes = Bentley.Deliverables.Gateway.TransmittalTypes;
using Bentley.Deliverables.Gateway.TransmittalTypes;

using Bentley.Deliverables.Gateway.Properties;
using Bentley.Deliverables.Common;

namespace Bentley.Deliverables.Gateway
{
    public partial class TransmittalLibrary : ITransmittalLibrary
    {
        private PWTransmittalDashboardInfo GetIncomingPackageInfo(string bcKey, IncomingPackageListItem package)
        {
            PWTransmittalDashboardInfo transmittalInfo;
            // Status precedence is archived, then recalled, then rejected, otherwise Submittal; a
            // package that is archived and also has a recall date shows as Archived.
            if (package.IsArchived)
                transmittalInfo = new PWTransmittalDashboardInfo(TransmittalTypes.TransmittalStatuses.Archived);
            else if (package.RecallDate != null)
                transmittalInfo = new PWTransmittalDashboardInfo(TransmittalTypes.TransmittalStatuses.Recalled);
            else if (package.RejectedDate != null)
                transmittalInfo = new PWTransmittalDashboardInfo(TransmittalTypes.TransmittalStatuses.Rejected);
            else
                transmittalInfo = new PWTransmittalDashboardInfo(TransmittalTypes.TransmittalStatuses.Submittal);

            transmittalInfo.PackageDirection = TransmittalTypes.PackageDirection.Incoming;
            transmittalInfo.Id = package.Id;
            transmittalInfo.PwTrGuid = package.Id;
            transmittalInfo.Code = package.Code;
            transmittalInfo.Name = package.Subject;
            transmittalInfo.Type = package.Type;
            transmittalInfo.TypeName = package.TypeName;
            transmittalInfo.ConfidentialPackageAccess = package.ConfidentialPackageAccess;
            // For ConfidentialNotAccessible, only direction, ids, code, subject, type, type name
            // and access level are set; every other field keeps its default.
            if (package.ConfidentialPackageAccess == ConfidentialPackageAccess.ConfidentialNotAccessible)
                return transmittalInfo;

            transmittalInfo.Classification = package.ClassificationLabel;
            transmittalInfo.BentleyConnectKey = bcKey;
            transmittalInfo.PurposeName = GetPackagePurpose(package.Type, package.PurposeName, package.TypeName);
            transmittalInfo.AcknowledgeDueDate = package.PackageAcknowledgeStatus.DueDate;
            // A missing reminder count defaults to 2 days here, while IsPackageOverdue uses 1 day
            // for the same missing value.
            transmittalInfo.AcknowledgeDueReminderDays = package.PackageAcknowledgeStatus.ReminderDaysCount ?? 2;
            transmittalInfo.ResponseDueDate = package.PackageResponseStatus.DueDate;
            transmittalInfo.ResponseDueReminderDays = package.PackageResponseStatus.ReminderDaysCount ?? 2;
            transmittalInfo.CreatedDate = package.IssuedDate;
            transmittalInfo.RequiredAcknowledgeCount = package.AcknowledgementsExpected;
            transmittalInfo.RespondersCount = package.ResponsesExpected;
            // The user counts as additional only when flagged as an additional responder and the
            // extra action is either still required or already completed.
            transmittalInfo.IsAdditional = package.CurrentUserResponseStatus.AdditionalResponder && (package.CurrentUserResponseStatus.IsAdditionalActionRequired || package.CurrentUserResponseStatus.IsCompleted);
            transmittalInfo.AdvisoryResponseDueDate = transmittalInfo.IsAdditional ? package.CurrentUserResponseStatus.DueDate : DateTime.MinValue;
            transmittalInfo.IsAckRequired = package.AssignedToMe && package.CurrentUserAcknowledgeStatus.IsRequired;
            transmittalInfo.IsAcknowledged = package.AssignedToMe && package.CurrentUserAcknowledgeStatus.IsCompleted;
            transmittalInfo.NumberAcknowledged = package.AcknowledgementsSent;
            transmittalInfo.IsResponseRequired = package.CurrentUserResponseStatus.IsRequired;
            transmittalInfo.IsResponded = package.CurrentUserResponseStatus.IsCompleted;
            // When the package is not assigned to the user, it is in progress if some, but not
            // all, expected responses are in: 1 of 3 gives true, while 0 of 3 or 3 of 3 gives
            // false.
            transmittalInfo.IsInProgress = package.AssignedToMe ? package.CurrentUserResponseStatus.IsInProgress : package.ResponsesSent != package.ResponsesExpected && package.ResponsesSent > 0;
            transmittalInfo.NumberResponded = package.ResponsesSent;
            transmittalInfo.NumberOptionalResponded = package.OptionalResponsesSentCount;
            // Users who are only in CC are treated as assigned as well.
            transmittalInfo.IsAssignedToMe = package.AssignedToMe || package.InCc;
            // The status chosen above is passed in, so recalled and rejected packages are never
            // reported as overdue.
            transmittalInfo.IsOverdue = IsPackageOverdue(transmittalInfo.TransmittalStatus, package);
            transmittalInfo.CanUseContent = package.PackageContentStatus.CanUseContent;
            transmittalInfo.IsApprovalRequested = package.CurrentUserApprovalStatus.IsRequired;

            // For transmittals, the advisory due date is kept only for additional responders.
            // Every other package type takes the user's due date directly and also gets the RFI
            // cycle and response fields.
            if (package.Type == PackageType.Transmittal)
                transmittalInfo.AdvisoryResponseDueDate = package.CurrentUserResponseStatus.AdditionalResponder ? package.CurrentUserResponseStatus.DueDate : DateTime.MinValue;
            else
            {
                transmittalInfo.RFIResponseOverdue = package.ResponseOverdue;
                transmittalInfo.AdvisoryResponseDueDate = package.CurrentUserResponseStatus.DueDate;
                // A cycle below 1 is raised to 1, so a value of 0 is shown as cycle 1.
                transmittalInfo.RFIResponseCycle = package.CurrentResponseCycle < 1 ? 1 : package.CurrentResponseCycle;
                var lastResponse = package.LastResponse;
                // The last response state is converted only when the response, its status and its
                // date are all present; otherwise the state is NotSent.
                if (lastResponse != null && lastResponse.Status != null && lastResponse.Date != null)
                    transmittalInfo.RFIResponseState = ConvertLastResponseStatusToRFIResponseStates(lastResponse.Status.Value);
                else
                    transmittalInfo.RFIResponseState = RFIResponseStates.NotSent;
            }

            // The single entry is built from the issuer's name, surname, email and company.
            transmittalInfo.RecipientsInfo = new string[] { GetRecipientInfo(
                                                                                package.IssuedBy.Name,
                                                                                package.IssuedBy.Surname,
                                                                                package.IssuedBy.EmailAddress,
                                                                                package.IssuedFromCompanyName)
            };
            transmittalInfo.ExternalPackageId = package.IssuedPackageCode;
            return transmittalInfo;
        }

        /// <summary>
        /// Chooses the purpose text shown for a package: transmittals use their purpose name, RFIs
        /// use their subtype name, and document requests and any other type use the enum name.
        /// </summary>
        private string GetPackagePurpose(PackageType packageType, string purpose, string typeName)
        {
            switch (packageType)
            {
                case PackageType.Transmittal:
                    return purpose;
                case PackageType.DocumentRequest:
                    return packageType.ToString();
                case PackageType.RFI:
                    return typeName;
                default:
                    return packageType.ToString();
            }
        }

        /// <summary>
        /// Overdue here also covers the reminder window: a required, uncompleted step is overdue
        /// when its due date is earlier than now plus the reminder days. For example, a response
        /// due in 1 day with 2 reminder days is already overdue. Dates are compared in UTC.
        /// </summary>
        private bool IsPackageOverdue(TransmittalStatuses status, IncomingPackageListItem package)
        {
            if (status == TransmittalStatuses.Recalled ||
                status == TransmittalStatuses.Rejected)
                return false;

            // A missing acknowledgement reminder count defaults to 1 day; a step without a due
            // date is never overdue.
            var acknowledgeTimeSpan = TimeSpan.FromDays(package.PackageAcknowledgeStatus.ReminderDaysCount ?? 1);
            if (package.PackageAcknowledgeStatus.IsRequired && !package.PackageAcknowledgeStatus.IsCompleted)
            {
                if (package.PackageAcknowledgeStatus.DueDate != null)
                {
                    if (package.PackageAcknowledgeStatus.DueDate.Value.ToUniversalTime() < DateTime.Now.ToUniversalTime() + acknowledgeTimeSpan)
                        return true;
                }
            }

            var responseTimeSpan = TimeSpan.FromDays(package.PackageResponseStatus.ReminderDaysCount ?? 1);
            if (package.PackageResponseStatus.IsRequired && !package.PackageResponseStatus.IsCompleted)
            {
                if (package.PackageResponseStatus.DueDate != null)
                {
                    if (package.PackageResponseStatus.DueDate.Value.ToUniversalTime() < DateTime.Now.ToUniversalTime() + responseTimeSpan)
                        return true;
                }

                // The additional responder's own due date is checked only when the package
                // response is required and incomplete, using the package's response reminder
                // window.
                if (package.CurrentUserResponseStatus.AdditionalResponder && package.CurrentUserResponseStatus.IsAdditionalActionRequired
                    && !package.CurrentUserResponseStatus.IsCompleted)
                {
                    if (package.CurrentUserResponseStatus.DueDate != null)
                    {
                        if (package.CurrentUserResponseStatus.DueDate.Value.ToUniversalTime() < DateTime.Now.ToUniversalTime() + responseTimeSpan)
                            return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Outgoing counterpart of the check above: it has the same acknowledgement and response
        /// rules, but there is no additional-responder check.
        /// </summary>
        private bool IsPackageOverdue(TransmittalStatuses status, OutgoingPackageListItem package)
        {
            if (status == TransmittalStatuses.Recalled ||
                status == TransmittalStatuses.Rejected)
                return false;

            var acknowledgeTimeSpan = TimeSpan.FromDays(package.PackageAcknowledgeStatus.ReminderDaysCount ?? 1);
            if (package.PackageAcknowledgeStatus.IsRequired && !package.PackageAcknowledgeStatus.IsCompleted)
            {
                if (package.PackageAcknowledgeStatus.DueDate != null)
                {
                    if (package.PackageAcknowledgeStatus.DueDate.Value.ToUniversalTime() < DateTime.Now.ToUniversalTime() + acknowledgeTimeSpan)
                        return true;
                }
            }

            var responseTimeSpan = TimeSpan.FromDays(package.PackageResponseStatus.ReminderDaysCount ?? 1);
            if (package.PackageResponseStatus.IsRequired && !package.PackageResponseStatus.IsCompleted)
            {
                if (package.PackageResponseStatus.DueDate != null)
                {
                    if (package.PackageResponseStatus.DueDate.Value.ToUniversalTime() < DateTime.Now.ToUniversalTime() + responseTimeSpan)
                        return true;
                }
            }
            return false;
        }

        public PWPackageSubtype[] GetGeneralCorrespondenceSubtypesForList(ILogContext logScope, int projectId, ProjectTransmittalListType type)
        {
            var bcKey = GetExistingBcProjectId(projectId);
            return GetGeneralCorrespondenceSubtypesForList(logScope.CreatePWProjectScope("GetGeneralCorrespondenceSubtypesForList", projectId), bcKey, type);
        }

        /// <summary>
        /// Collects the RFI subtype names that appear in the chosen list. Each entry has an empty
        /// Id and the RFI package type, and an empty responder list is passed to the client.
        /// </summary>
        public PWPackageSubtype[] GetGeneralCorrespondenceSubtypesForList(ILogContext logScope, string bcKey, ProjectTransmittalListType type)
        {
            var result = new List<PWPackageSubtype>();
            var responders = new List<Guid>();
            // A list type other than Issued, Submittals or Drafts matches no case and returns an
            // empty array.
            switch (type)
            {
                case ProjectTransmittalListType.Issued:
                    logScope.Log("Client.Operations.GetOutgoingPackageList ({0})", bcKey);
                    result.AddRange(m_wsgClient.Operations.GetOutgoingPackageList(bcKey, responders, PackageType.RFI).Packages.Select(p =>
                        new PWPackageSubtype() { Id = Guid.Empty, PackageType = PackageType.RFI, Name = p.TypeName }).Distinct());
                    break;
                case ProjectTransmittalListType.Submittals:
                    logScope.Log("Client.Operations.GetIncomingPackageList ({0})", bcKey);
                    result.AddRange(m_wsgClient.Operations.GetIncomingPackageList(bcKey, responders, PackageType.RFI).Packages.Select(p =>
                        new PWPackageSubtype() { Id = Guid.Empty, PackageType = PackageType.RFI, Name = p.TypeName }).Distinct());
                    break;
                case ProjectTransmittalListType.Drafts:
                    logScope.Log("Client.Operations.GetDraftPackageList ({0})", bcKey);
                    result.AddRange(m_wsgClient.Operations.GetDraftPackageList(bcKey, responders, PackageType.RFI).Packages.Select(p =>
                        new PWPackageSubtype() { Id = Guid.Empty, PackageType = PackageType.RFI, Name = p.TypeName }).Distinct());
                    break;
            }
            return result.ToArray();
        }

        public PWPackageSubtype[] GetAvailableGeneralCorrespondenceSubtypes(ILogContext logScope, int projectId)
        {
            var bcKey = GetExistingBcProjectId(projectId);
            return GetAvailableGeneralCorrespondenceSubtypes(logScope.CreatePWProjectScope("GetAvailableGeneralCorrespondenceSubtypes", projectId), bcKey);
        }

        /// <summary>
        /// Loads only the project's package subtypes. Throws with the project-not-found message
        /// when no project has the given key as its Uri.
        /// </summary>
        public PWPackageSubtype[] GetAvailableGeneralCorrespondenceSubtypes(ILogContext logScope, string bcKey)
        {
            logScope.Log("Client.Projects.GetAllRequest ({0})", bcKey);
            var project = m_wsgClient.Projects.GetAll(bcKey, propertyAccessExpression: x => x.PackageSubtypes, predicate: x => x.Uri == bcKey).FirstOrDefault();

            if (project == null)
                throw new Exception(Resources.ErrorProjectNotFound);

            return project.PackageSubtypes.Select(x => new PWPackageSubtype()
            {
                Name = x.Name,
                Id = x.Id,
                PackageType = x.PackageType
            }).ToArray();
        }

        public PWTrExternalPerson InviteExternalUser(ILogContext logScope, int projectId, string email, string body)
        {
            // A null, empty or whitespace-only email is rejected; otherwise the email is trimmed
            // before the link invitation is sent with the given body.
            if (string.IsNullOrWhiteSpace(email)) throw new ArgumentNullException("email");
            var bcKey = GetExistingBcProjectId(projectId);
            logScope.CreatePWProjectScope("InviteExternalUser", projectId).Log("Client.Operations.InitiateLinkProjects ({0}, {1})", bcKey, body);
            return new PWTrExternalPerson(m_wsgClient.Operations.InitiateLinkProjects(bcKey, email.Trim(), false, null, body));
        }

        /// <summary>
        /// The client calls are made when this method runs, but the mapping to PWTrExternalPerson
        /// is deferred until the caller enumerates the result with ToArray or ToLookup.
        /// GetProjectId supplies the second argument from the same key.
        /// </summary>
        private IEnumerable<PWTrExternalPerson> GetExternalProjectParticipantsInternal(ILogContext logScope, int projectId, bool includeMyself, string pattern)
        {
            var bcKey = GetExistingBcProjectId(projectId);
            logScope.CreatePWProjectScope("GetExternalProjectParticipants", projectId).Log("Client.Operations.GetPossibleRecipients ({0})", bcKey);
            return m_wsgClient.Operations.GetPossibleRecipients(bcKey, GetProjectId(logScope, bcKey), includeMyself, false, pattern).Select(x => new PWTrExternalPerson(x));
        }
        public PWTrExternalPerson[] GetExternalProjectParticipants(ILogContext logScope, int projectId, string pattern, bool includeMyself)
        {
            return GetExternalProjectParticipantsInternal(logScope, projectId, includeMyself, pattern).ToArray();
        }

        /// <summary>
        /// Gets suggested package recipients to notify based on past notifications.
        /// </summary>
        /// <param name="logScope">The log scope.</param>
        /// <param name="projectId">The project id.</param>
        /// <param name="packageId">The package to get suggestions for.</param>
        /// <param name="isSubmittal">If true - package is submitted transmittal, if false - package is own transmittal.</param>
        /// <returns></returns>
        public IEnumerable<Guid> GetSuggestedPackageRecipientsToNotify(ILogContext logScope, int projectId, PackageId packageId, bool isSubmittal)
        {
            logScope.CreatePWProjectScope("GetSuggestedPackageRecipientsToNotify", projectId)
                .Log("SharedPackageSavedUsers.GetAll ({0}:{1})", packageId.BentleyConnectKey, packageId.Id);
            // A submittal is treated as an incoming package and the user's own transmittal as
            // outgoing; NotifyPackageRecipientsViaEmail maps the flag the same way.
            var packageType = isSubmittal ? PackageDirectionType.Incoming : PackageDirectionType.Outgoing;
            // Returns the ids of the active saved participants for that direction only; the
            // selection of ids runs when the caller enumerates the result.
            return m_wsgClient.SharedPackageSavedUsers.GetAll(
                               packageId.BentleyConnectKey,
                               predicate: x => x.PackageType == packageType && x.SavedParticipant.IsActive,
                               propertyAccessExpression: x => new { x, x.SavedParticipant })
                               .Select(s => s.SavedParticipant.Id);
        }

        public void NotifyPackageRecipientsViaEmail(ILogContext logScope, PackageId packageId, IEnumerable<Guid> usersToNotify, string comment, bool isSubmittal)
        {
            logScope.CreateScope("NotifyPackageRecipientsViaEmail ({0})", packageId).Log("Operations.SendShareNotificationsOperation.Execute");
            // The selected user ids and the comment are passed straight to the share-notification
            // operation for this package.
            m_wsgClient.Operations.SendShareNotificationsOperation.Execute(
                                        packageId.BentleyConnectKey,
                                        packageId.Id,
                                        comment,
                                        isSubmittal ? PackageDirectionType.Incoming : PackageDirectionType.Outgoing,
                                        selectedIds: usersToNotify);
        }

        public ILookup<string, PWTrExternalPerson> GetExternalProjectParticipantsLookup(ILogContext logScope, int projectId, bool includeMyself, string pattern)
        {
            // Participants are keyed by their lowercased email, so several participants with the
            // same email fall under one key.
            return GetExternalProjectParticipantsInternal(logScope, projectId, includeMyself, pattern).ToLookup(x => x.Email.ToLower(), x => x);
        }

        public PWTrExternalPerson[] GetPossibleAdditionalReviewers(ILogContext logScope, string repositoryId, IEnumerable<Guid> responseIds)
        {
            logScope.Log("Client.Operations.GetPossibleAdditionalReviewers ({0})", repositoryId);
            // Only candidates marked as able to act as additional reviewers are kept.
            return m_wsgClient.Operations.GetPossibleAdditionalReviewers(repositoryId, responseIds)
                .Where(x => x.CanActAsAdditionReviewer)
                .Select(x => new PWTrExternalPerson(x)).ToArray();
        }

        public PWTrExternalPerson[] GetPossibleAnswerReviewers(ILogContext logScope, string repositoryId, Guid responseId)
        {
            logScope.Log("Client.Operations.GetPossibleAnswerReviewersOperation ({0}, {1})", repositoryId, responseId);
            // Only candidates marked as able to act as reviewers of this response are kept.
            return m_wsgClient.Operations.GetPossibleAnswerReviewersOperation.Execute(repositoryId, responseId)
                .Where(x => x.CanActAsReviewer)
                .Select(x => new PWTrExternalPerson(x)).ToArray();
        }

        public PWTrExternalPerson[] GetPossibleDelegates(ILogContext logScope, string repositoryId, Guid incomingPackageRecipientId)
        {
            logScope.Log("Client.Operations.GetPossibleIncomingPackageRecipientsDelegatesOperation.Execute ({0}, {1})",
                repositoryId, incomingPackageRecipientId);
            // Reads the Participants list of the operation's result and keeps those who can act as
            // delegates for the given incoming-package recipient.
            return m_wsgClient.Operations.GetPossibleIncomingPackageRecipientsDelegatesOperation.Execute(repositoryId, incomingPackageRecipientId).Participants
                .Where(x => x.CanActAsDelegate)
                .Select(x => new PWTrExternalPerson(x)).ToArray();
        }

        public PWTrExternalPerson[] GetPossibleAdvisoryRecipients(ILogContext logScope, string repositoryId, Guid response)
        {
            logScope.Log("Client.Operations.GetPossibleAnswerAdvisors ({0}, {1})", repositoryId, response);
            // Only candidates marked as able to act as advisors for the response are kept.
            return m_wsgClient.Operations.GetPossibleAnswerAdvisors(repositoryId, response)
                .Where(x => x.CanActAsAdvisor)
                .Select(x => new PWTrExternalPerson(x)).ToArray();
        }
    }
}
