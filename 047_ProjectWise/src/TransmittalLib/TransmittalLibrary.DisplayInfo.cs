/*
 * Builds dashboard rows for a project's transmittal lists and invites external users to link to a
 * project. GetTransmittalsDisplayInfo resolves the project's BentleyConnect key once. It then
 * calls the incoming, draft or outgoing list operation according to the list type and type filter,
 * and maps each returned item through the matching Get…PackageInfo converter. Each converter
 * derives a status, copies names, counts and due dates, and for RFIs derives a response state
 * through ConvertLastResponseStatusToRFIResponseStates. GetRecipientInfo formats the recipient
 * text shown on each row. InviteExternalUser validates its input, resolves the key from the active
 * datasource and wraps the server's link or invite reply as an external person.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using ProjectWise;

using BTSTypes;
using BTSTypes.Objects;
using TransmittalTypes;

namespace TransmittalLib
{
    public partial class TransmittalLibrary
    {
        #region General Methods

        /// <summary>
        /// Returns requested list of transmittals
        /// </summary>
        /// <param name="ds">Pw datasource</param>
        /// <param name="pwProjectId">Pw project id</param>
        /// <param name="type">Outgoing, incoming, draft</param>
        /// <param name="filter">If equal to None then transmittals, RFI and submittals will be returned for incoming and transmittals and RFI for others</param>
        /// <param name="packagesIds">Ids of the requested packages</param>
        private PWTransmittalDashboardInfo[] GetTransmittalsDisplayInfo(Datasource ds, ProjectId pwProjectId, ProjectTransmittalListType type,
            ListFilterType filter, IEnumerable<Guid> packagesIds)
        {
            // This one key is passed to every list call and stamped on each row as
            // BentleyConnectKey.
            string bcKey = GetExistingBCProjectId(ds, pwProjectId);

            List<PWTransmittalDashboardInfo> result = new List<PWTransmittalDashboardInfo>();

            // An unknown list type or filter returns null rather than an empty array, while an
            // empty server list returns an empty array, so callers must tell the two apart.
            switch (type)
            {
                // Submittals
                case ProjectTransmittalListType.Submittals:
                    // Submittals come from the incoming list.
                    switch (filter)
                    {
                        case ListFilterType.None:
                            // With filter None no package type is sent to the server, so each
                            // package's own Type decides whether it is treated as an RFI.
                            ICollection<IncomingPackageListItem> packages = WsgClient.Operations.GetIncomingPackageList(bcKey, packagesIds).Packages;
                            result.AddRange(packages.Select(package => GetIncomingPackageInfo(bcKey, package, package.Type == BRIRIBEX.Model.Enum.PackageType.RequestForInformation)));
                            break;

                        case ListFilterType.Transmittal:
                            // The type filter is sent to the server and isRFI is fixed by the
                            // filter rather than read from each package; the RFI case below does
                            // the same with true.
                            result.AddRange(WsgClient.Operations.GetIncomingPackageList(bcKey, packagesIds,
                                BRIRIBEX.Model.Enum.PackageType.Transmittal).Packages.Select(package => GetIncomingPackageInfo(bcKey, package, false)));
                            break;

                        case ListFilterType.RFI:
                            result.AddRange(WsgClient.Operations.GetIncomingPackageList(bcKey, packagesIds,
                                BRIRIBEX.Model.Enum.PackageType.RequestForInformation).Packages.Select(package => GetIncomingPackageInfo(bcKey, package, true)));
                            break;

                        default:
                            return null;
                    }
                    return result.ToArray();

                // Proposals
                case ProjectTransmittalListType.Drafts:
                    // Drafts use the same None, Transmittal and RFI pattern against the draft
                    // list.
                    switch (filter)
                    {
                        case ListFilterType.None:
                            result.AddRange(WsgClient.Operations.GetDraftPackageList(bcKey, packagesIds
                                                                                    ).Packages.Select(package => GetDraftPackageInfo(bcKey, package,
                                                                                                                                      package.Type ==
                                                                                                                                      BRIRIBEX.Model.Enum.PackageType
                                                                                                                                          .RequestForInformation)));
                            break;

                        case ListFilterType.Transmittal:
                            result.AddRange(
                                WsgClient.Operations.GetDraftPackageList(bcKey, packagesIds,BRIRIBEX.Model.Enum.PackageType.Transmittal)
                                    .Packages.Select(package => GetDraftPackageInfo(bcKey, package, false)));
                            break;

                        case ListFilterType.RFI:
                            result.AddRange(WsgClient.Operations.GetDraftPackageList(bcKey, packagesIds,
                                BRIRIBEX.Model.Enum.PackageType.RequestForInformation).Packages.Select(package => GetDraftPackageInfo(bcKey, package, true)));
                            break;

                        default:
                            return null;
                    }
                    return result.ToArray();

                // Transmittals
                case ProjectTransmittalListType.Issued:
                    // Issued packages use the same pattern against the outgoing list.
                    switch (filter)
                    {
                        case ListFilterType.None:
                            result.AddRange(WsgClient.Operations.GetOutgoingPackageList(bcKey, packagesIds).Packages.Select(package => GetOutgoingPackageInfo(bcKey, package, package.Type == BRIRIBEX.Model.Enum.PackageType.RequestForInformation)));
                            break;

                        case ListFilterType.Transmittal:
                            result.AddRange(WsgClient.Operations.GetOutgoingPackageList(bcKey, packagesIds,BRIRIBEX.Model.Enum.PackageType.Transmittal).Packages.Select(package => GetOutgoingPackageInfo(bcKey, package, false)));

                            break;

                        case ListFilterType.RFI:
                            result.AddRange(
                                WsgClient.Operations.GetOutgoingPackageList(bcKey, packagesIds, BRIRIBEX.Model.Enum.PackageType.RequestForInformation)
                                    .Packages.Select(package => GetOutgoingPackageInfo(bcKey, package, true)));
                            break;

                        default:
                            return null;
                    }
                    return result.ToArray();

                default:
                    return null;
            }
        }

        private string GetRecipientInfo(string name, string surname, string email, string companyName)
        {
            // The full name is used only when both name and surname are non-empty, otherwise the
            // email. A non-null company is appended after a comma, even when it is empty. Example:
            // "Ann", "Lee", "a@x", "Acme" gives "Ann Lee, Acme", and "Ann", null, "a@x", null
            // gives "a@x".
            return $"{(!string.IsNullOrEmpty(name)&&!string.IsNullOrEmpty(surname) ? $"{name} {surname}" : email)}{(companyName != null ? ", " + companyName : "")}";
        }

        private RFIResponseStates ConvertLastResponseStatusToRFIResponseStates(BRIRIBEX.Model.Enum.LastResponseStatus status)
        {
            // Only these four statuses have their own state; every other value maps to NotSent.
            switch (status)
            {
                case BRIRIBEX.Model.Enum.LastResponseStatus.ApprovedToIssue:
                    return RFIResponseStates.ResponseAccepted;

                case BRIRIBEX.Model.Enum.LastResponseStatus.RequestedForRevision:
                    return RFIResponseStates.ResponseRejected;

                case BRIRIBEX.Model.Enum.LastResponseStatus.PreliminaryResponse:
                    return RFIResponseStates.PreliminaryResponseSent;

                case BRIRIBEX.Model.Enum.LastResponseStatus.ResponseCompleted:
                    return RFIResponseStates.ResponseSent;

                default:
                    return RFIResponseStates.NotSent;
            }
        }


        private PWTransmittalDashboardInfo GetOutgoingPackageInfo(string bcKey, OutgoingPackageListItem package, bool isRFI)
        {
            PWTransmittalDashboardInfo info;

            // Precedence is archived, then recalled, then rejected, so a recalled package with
            // rejections shows as Recalled. Rejected is set by a rejection date or by any
            // recipient rejection; otherwise the status is DispatchCompleted.
            if (package.IsArchived)
                info = new PWTransmittalDashboardInfo(TransmittalStatuses.Archived, isRFI);
            else if (package.RecallDate != null)
                info = new PWTransmittalDashboardInfo(TransmittalStatuses.Recalled, isRFI);
            else if (package.RejectedDate != null || package.HasAnyRejections)
                info = new PWTransmittalDashboardInfo(TransmittalStatuses.Rejected, isRFI);
            else
                info = new PWTransmittalDashboardInfo(TransmittalStatuses.DispatchCompleted, isRFI);

            info.Name = package.Subject;
            info.Classification = package.ClassificationLabel;
            info.Code = package.Code;
            info.Id = package.Id.ToString();
            info.PwTrGuid = package.Id;
            info.BentleyConnectKey = bcKey;
            // RFIs always show "RFI" as the purpose, whatever the package's own purpose is.
            info.PurposeName = isRFI ? "RFI" : package.Purpose;
            info.IssueDate = package.IssuedDate;
            info.AcknowledgeDueDate = package.PackageAcknowledgeStatus.DueDate;
            // A missing reminder count becomes 0 here, while the incoming rows use 2.
            info.AcknowledgeDueReminderDays = package.PackageAcknowledgeStatus.ReminderDaysCount ?? 0;
            info.ResponseDueDate = package.PackageResponseStatus.DueDate;
            info.ResponseDueReminderDays = package.PackageResponseStatus.ReminderDaysCount ?? 0;

            info.RequiredAcknowledgeCount = package.AcknowledgementsExpected;
            info.RespondersCount = package.ResponsesExpected;
            info.NumberAcknowledged = package.AcknowledgementsReceived;
            info.NumberResponded = package.ResponsesReceived;
            // A package counts as in progress when a responses file exists or some but not all
            // responses are in. With 3 expected, 1 received gives true, while 0 or 3 received give
            // false unless the file exists.
            info.IsInProgress = package.DoesResponsesFileExist || (package.ResponsesReceived > 0 && package.ResponsesExpected != package.ResponsesReceived);
            info.IsIssuer = package.Issuer;
            info.IsOwner = package.Owned;
            info.RejectedRecipientLinks = package.RejectedRecipientLinks;
            info.DeletedRecipientLinks = package.DeletedRecipientLinksCount;

            if (isRFI)
            {
                info.RFIResponseOverdue = package.ResponseOverdue;
                // The response cycle is clamped to at least 1, so a cycle of 0 shows as 1.
                info.RFIResponseCycle = package.CurrentResponseCycle < 1 ? 1 : package.CurrentResponseCycle;
                OutgoingLastResponse lastResponse = package.LastResponse;

                // If either the status or the date of the last response is missing, the state is
                // NotSent; the status is converted only when both are present.
                if (lastResponse.Status == null || lastResponse.Date == null)
                    info.RFIResponseState = RFIResponseStates.NotSent;
                else
                    info.RFIResponseState = ConvertLastResponseStatusToRFIResponseStates(lastResponse.Status.Value);
            }

            // Each recipient becomes one display string, in the order the package lists them.
            info.RecipientsInfo = package.Recipients.Select(x => GetRecipientInfo(x.Name, x.Surname, x.EmailAddress, x.CompanyName)).ToArray();

            return info;
        }

        private PWTransmittalDashboardInfo GetDraftPackageInfo(string bcKey, DraftPackageListItem package, bool isRFI)
        {
            PWTransmittalDashboardInfo info;
            // Only InProgress maps to DispatchInProgress; every other issue status stays Draft and
            // differs only in the issuing sub-state.
            switch (package.IssueStatus)
            {
                case BRIRIBEX.Model.Enum.IssueStatus.InProgress:
                    info = new PWTransmittalDashboardInfo(TransmittalStatuses.DispatchInProgress, DraftIssuingStates.PackingIssuingInProgress, isRFI);
                    break;

                case BRIRIBEX.Model.Enum.IssueStatus.ReviewSent:
                    info = new PWTransmittalDashboardInfo(TransmittalStatuses.Draft, DraftIssuingStates.SentForReview, isRFI);
                    break;

                case BRIRIBEX.Model.Enum.IssueStatus.ReviewReceived:
                    info = new PWTransmittalDashboardInfo(TransmittalStatuses.Draft, DraftIssuingStates.ReceivedForReview, isRFI);
                    break;

                case BRIRIBEX.Model.Enum.IssueStatus.NotIssued:
                    // A package that has not been issued shows Rejected only when its review state
                    // is RejectedForReview, and None otherwise.
                    info = new PWTransmittalDashboardInfo(TransmittalStatuses.Draft,
                        package.ReviewState != BRIRIBEX.Model.Enum.DraftReviewState.RejectedForReview
                            ? DraftIssuingStates.None
                            : DraftIssuingStates.Rejected, isRFI);
                    break;

                default:
                    info = new PWTransmittalDashboardInfo(TransmittalStatuses.Draft, DraftIssuingStates.None, isRFI);
                    break;
            }

            info.Name = package.Subject;
            info.Classification = package.ClassificationLabel;
            info.Code = package.Code;
            info.Id = package.Id.ToString();
            info.BentleyConnectKey = bcKey;
            info.PwTrGuid = package.Id;
            info.CreatedDate = package.CreatedDate;
            info.PurposeName = isRFI ? "RFI" : package.Purpose;
            info.AcknowledgeDueActiveType = package.AcknowledgeDueActiveType;
            info.AcknowledgeDueDate = package.AcknowledgeDueDate;
            info.AcknowledgeDueDaysAfterIssue = package.AcknowledgeDueDaysAfterIssue;
            info.ResponseDueActiveType = package.ResponseDueActiveType;
            info.ResponseDueDate = package.ResponseDueDate;
            info.ResponseDueDaysAfterIssue = package.ResponseDueDaysAfterIssue;
            info.IsOwner = package.Owned;

            if (!isRFI)
            {
                // Non-RFI drafts show the planned issue due date as the issue date; RFI drafts
                // leave IssueDate unset.
                info.IssueDate = package.PlannedIssueStatus.DueDate;
            }

            return info;
        }


        private PWTransmittalDashboardInfo GetIncomingPackageInfo(string bcKey, IncomingPackageListItem package, bool isRFI)
        {
            PWTransmittalDashboardInfo info;
            // The same precedence as outgoing rows applies, but only the rejection date marks an
            // incoming package Rejected; otherwise it shows as Submittal.
            if (package.IsArchived)
                info = new PWTransmittalDashboardInfo(TransmittalStatuses.Archived, isRFI);
            else if (package.RecallDate != null)
                info = new PWTransmittalDashboardInfo(TransmittalStatuses.Recalled, isRFI);
            else if (package.RejectedDate != null)
                info = new PWTransmittalDashboardInfo(TransmittalStatuses.Rejected, isRFI);
            else
                info = new PWTransmittalDashboardInfo(TransmittalStatuses.Submittal, isRFI);

            info.Name = package.Subject;
            info.Classification = package.ClassificationLabel;
            info.Code = package.Code;
            info.Id = package.Id.ToString();
            info.BentleyConnectKey = bcKey;
            info.PurposeName = isRFI ? "RFI" : package.PurposeName;
            info.AcknowledgeDueDate = package.CurrentUserAcknowledgeStatus.DueDate;
            // For incoming rows a missing reminder count becomes 2, for both the acknowledge and
            // the response due dates.
            info.AcknowledgeDueReminderDays = package.CurrentUserAcknowledgeStatus.ReminderDaysCount ?? 2;
            info.ResponseDueDate = package.CurrentUserResponseStatus.DueDate;
            info.ResponseDueReminderDays = package.CurrentUserResponseStatus.ReminderDaysCount ?? 2;
            // For a received package the created date shown is its issue date.
            info.CreatedDate = package.IssuedDate;

            info.RequiredAcknowledgeCount = package.AcknowledgementsExpected;
            info.RespondersCount = package.ResponsesExpected;
            // refresh packages list - wrong additional state
            // May not be valid for old API versions techically; however there is no 'public' way to get other responders list, so should be fine
            info.IsAdditional = package.CurrentUserResponseStatus.AdditionalResponder && 
                                (package.CurrentUserResponseStatus.IsAdditionalActionRequired 
                                 || package.CurrentUserResponseStatus.IsCompleted);
            // IsAdditional requires the user to be an additional responder who also either still
            // needs to act or has completed.
            info.AdvisoryResponseDueDate = info.IsAdditional ? package.CurrentUserResponseStatus.DueDate : DateTime.MinValue;
            info.IsAckRequired = package.CurrentUserAcknowledgeStatus.IsRequired;
            info.IsAcknowledged = package.CurrentUserAcknowledgeStatus.IsCompleted;
            info.NumberAcknowledged = package.AcknowledgementsSent;
            info.IsResponseRequired = package.CurrentUserResponseStatus.IsRequired;
            info.IsResponded = package.CurrentUserResponseStatus.IsCompleted;
            // For a package assigned to the current user, the user's own progress flag is used.
            // Otherwise partial responses count, so 1 of 2 sent gives true and 0 or 2 of 2 give
            // false.
            info.IsInProgress = package.AssignedToMe
                                ? package.CurrentUserResponseStatus.IsInProgress
                                : (package.ResponsesSent != package.ResponsesExpected && package.ResponsesSent > 0);
            info.NumberResponded = package.ResponsesSent;
            info.PwTrGuid = package.Id;
            // Users who are only in CC also count as assigned.
            info.IsAssignedToMe = package.AssignedToMe || package.InCc;

            // Both branches reassign AdvisoryResponseDueDate. Non-RFI rows use the due date for
            // any additional responder, without the extra IsAdditional conditions, and
            // DateTime.MinValue otherwise. RFI rows always use the user's response due date.
            if (!isRFI)
            {
                info.AdvisoryResponseDueDate = package.CurrentUserResponseStatus.AdditionalResponder ? package.CurrentUserResponseStatus.DueDate : DateTime.MinValue;
            }
            else
            {
                info.RFIResponseOverdue = package.ResponseOverdue;
                info.AdvisoryResponseDueDate = package.CurrentUserResponseStatus.DueDate;
                info.RFIResponseCycle = package.CurrentResponseCycle < 1 ? 1 : package.CurrentResponseCycle;
                IncomingLastResponse lastResponse = package.LastResponse;

                if (lastResponse.Status == null || lastResponse.Date == null)
                    info.RFIResponseState = RFIResponseStates.NotSent;
                else
                    info.RFIResponseState = ConvertLastResponseStatusToRFIResponseStates(lastResponse.Status.Value);
            }

            // Incoming rows list a single entry: the issuer together with the issuing company
            // name.
            info.RecipientsInfo = new[]{GetRecipientInfo(package.IssuedBy.Name, package.IssuedBy.Surname, package.IssuedBy.EmailAddress, package.IssuedFromCompanyName)};

            // ExternalPackageId carries the code the package was issued under.
            info.ExternalPackageId = package.IssuedPackageCode;
            return info;
        }
        #endregion

        #region External users
        /// <summary>
        /// Invites external user, will create portal account for him and send invitation
        /// </summary>
        public PWTrExternalPerson InviteExternalUser(int projectId, string email, string subject, string body)
        {
            // Null, empty or whitespace-only email or subject throws; the body is not checked.
            if (string.IsNullOrWhiteSpace(email) || string.IsNullOrWhiteSpace(subject))
            {
                throw new ArgumentException("no email or subject");
            }

            // The project is resolved from the active datasource, with projectId treated as a
            // local id.
            Datasource ds = Datasource.CreateFromActive();
            ProjectId pwProjectId = ds.Projects.MakeFromLocalId(projectId);

            string projectBcKey = GetExistingBCProjectId(ds, pwProjectId);

            // The email is trimmed before the link request is sent.
            ProjectLinkOrInvite linkInviteInfo = WsgClient.Operations.InitiateLinkProjects(projectBcKey, email.Trim(), subject, body);
            // Email and portal login both come from the contact email in the server's reply, not
            // from the email argument.
            return new PWTrExternalPerson
            {
                Email = linkInviteInfo.LinkedProjectContactPersonEmail,
                HasPortalAccess = true,
                PortalLoginName = linkInviteInfo.LinkedProjectContactPersonEmail,
                Membership = new[]
                {
                    new PWTrOrgMember
                    {
                        // The job title stays empty. A null or empty company name or linked
                        // project name in the reply is replaced by a pending placeholder from the
                        // resources.
                        JobTitle = "",
                        OrgName = string.IsNullOrEmpty(linkInviteInfo.LinkedProjectCompanyName) 
                            ? ProjectWise.Deliverables.Management.Client.Managed.Properties.Resources.Pending_User_Company 
                            : linkInviteInfo.LinkedProjectCompanyName
                    }
                },
                LinkInviteId = linkInviteInfo.Id,
                ProjectLinkName = string.IsNullOrEmpty(linkInviteInfo.LinkedProjectName) 
                    ? ProjectWise.Deliverables.Management.Client.Managed.Properties.Resources.Pending_User_Project 
                    : linkInviteInfo.LinkedProjectName,
                IsInternal = false
            };
        }
        
        #endregion
    }
}
