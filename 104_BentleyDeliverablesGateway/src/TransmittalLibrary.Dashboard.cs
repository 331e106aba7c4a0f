/*
 * Builds the rows for a project's package dashboard. GetTransmittalsDisplayInfo picks the
 * incoming, draft or outgoing list call on m_wsgClient based on the list type and filter. It drops
 * every package whose type is not Transmittal, RFI or Correspondence, then maps each remaining
 * item to a PWTransmittalDashboardInfo. The outgoing and draft mappers first work out a display
 * status, then copy the identifying fields. They return early, before any dates, counts or
 * recipients, when a confidential package is not accessible to the user. Small helpers format
 * recipient labels and translate the last RFI response status.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Net.Http;

using Bentley.Bts.Utilities;
using Bentley.Deliverables.Common;

using Bentley.Deliverables.Gateway.TransmittalTypes;

using BTSTypes;
using BRIRIBEX.Model.Enum;
using BTSTypes.Objects;

namespace Bentley.Deliverables.Gateway
{
    /// <summary> 
    /// Provides an interface to Bentley ProjectWise Deliverable web services library.
    /// This interface is for Transmittal needs and includes Transmittal Management and Transmittal actions (i.e. issue, acknowledge and etc.).
    /// </summary>
    public partial class TransmittalLibrary : ITransmittalLibrary
    {
        /// <summary>
        /// Gets a list of transmittals with specified criteria.
        /// </summary>
        /// <param name="logScope">Logger object to log messages.</param>
        /// <param name="bcKey">Bentley connect Key (ProjectId).</param>
        /// <param name="type">Type of packages to load, can be OutBox (Issued), Incoming (Received) or Drafts.</param>
        /// <param name="filter">Transmittal type filter, All packages, RFIs only, Transmittals Only or Correspondences only.</param>
        /// <param name="packagesIds">Package ids to get transmittals for.</param>
        /// <param name="stateFilter">Property to determine whether to show only not archived packages, archived, or both.</param>
        /// <param name="typeName">Correspondence type name. Ex.: "Request for Information", "Technical Query", "Information", "Data for Approval", "Data for Comment", "Data for Acceptance", "Closure", "Other".</param>
        /// <returns></returns>
        public PWTransmittalDashboardInfo[] GetTransmittalsDisplayInfo(ILogContext logScope, string bcKey, ProjectTransmittalListType type, ListFilterTypes filter, IEnumerable<Guid> packagesIds, PackageStateFilterType stateFilter, string typeName)
        {
            // Accumulates the mapped rows. If the server returns no matching packages, the caller
            // gets an empty array, not null.
            List<PWTransmittalDashboardInfo> infoList = new List<PWTransmittalDashboardInfo>();
            // A list type other than Submittals, Drafts or Issued returns null instead of an empty
            // array, so callers must handle both.
            switch (type)
            {
                // Submittals are read from the incoming package list, and stateFilter (archived or
                // not) is passed through.
                case ProjectTransmittalListType.Submittals:
                    logScope.Log("Client.Operations.GetIncomingPackageList ({0}, {1})", filter, bcKey);
                    switch (filter)
                    {
                        case ListFilterTypes.All:
                            // Passing null as the package type means the server applies no type
                            // filter. IsKnownPackageType still removes unknown types on the
                            // client.
                            var allIncoming = m_wsgClient.Operations.GetIncomingPackageList(bcKey, packagesIds, null, stateFilter);
                            infoList.AddRange(allIncoming.Packages.Where(package => IsKnownPackageType(package.Type)).Select(package => GetIncomingPackageInfo(bcKey, package)));
                            break;
                        case ListFilterTypes.Transmittal:
                            var incomingTrasn = m_wsgClient.Operations.GetIncomingPackageList(bcKey, packagesIds, PackageType.Transmittal, stateFilter);
                            infoList.AddRange(incomingTrasn.Packages.Where(package => IsKnownPackageType(package.Type)).Select(package => GetIncomingPackageInfo(bcKey, package)));
                            break;
                        case ListFilterTypes.RFI:
                            var incomingRFI = m_wsgClient.Operations.GetIncomingPackageList(bcKey, packagesIds, PackageType.RFI, stateFilter);
                            infoList.AddRange(incomingRFI.Packages.Where(package => IsKnownPackageType(package.Type)).Select(package => GetIncomingPackageInfo(bcKey, package)));
                            break;
                        case ListFilterTypes.Correspondence:
                            var incomingCorrespondence = m_wsgClient.Operations.GetIncomingPackageList(bcKey, packagesIds, PackageType.Correspondence, stateFilter);
                            // For correspondences, typeName narrows the rows further. Null or
                            // empty keeps all of them; otherwise only an exact, case-sensitive
                            // match on package.TypeName survives. With typeName "Closure", a
                            // package whose TypeName is "Other" is dropped.
                            infoList.AddRange(incomingCorrespondence.Packages.Where(package => IsKnownPackageType(package.Type)).Where(package => string.IsNullOrEmpty(typeName) || typeName == package.TypeName).Select(package => GetIncomingPackageInfo(bcKey, package)));
                            break;
                        default:
                            // An unrecognised filter abandons the whole call and returns null,
                            // even though infoList is still empty.
                            return null;
                    }

                    break;
                // GetDraftPackageList takes no stateFilter, so the archived state filter has no
                // effect on drafts.
                case ProjectTransmittalListType.Drafts:
                    logScope.Log("Client.Operations.GetDraftPackageList ({0}, {1})", filter, bcKey);
                    switch (filter)
                    {
                        case ListFilterTypes.All:
                            var allDraft = m_wsgClient.Operations.GetDraftPackageList(bcKey, packagesIds);
                            infoList.AddRange(allDraft.Packages.Where(package => IsKnownPackageType(package.Type)).Select(package => GetDraftPackageInfo(bcKey, package)));
                            break;
                        case ListFilterTypes.Transmittal:
                            var draftTransn = m_wsgClient.Operations.GetDraftPackageList(bcKey, packagesIds, PackageType.Transmittal);
                            infoList.AddRange(draftTransn.Packages.Where(package => IsKnownPackageType(package.Type)).Select(package => GetDraftPackageInfo(bcKey, package)));
                            break;
                        case ListFilterTypes.RFI:
                            var draftRFI = m_wsgClient.Operations.GetDraftPackageList(bcKey, packagesIds, PackageType.RFI);
                            infoList.AddRange(draftRFI.Packages.Where(package => IsKnownPackageType(package.Type)).Select(package => GetDraftPackageInfo(bcKey, package)));
                            break;
                        case ListFilterTypes.Correspondence:
                            var draftCorrespondence = m_wsgClient.Operations.GetDraftPackageList(bcKey, packagesIds, PackageType.Correspondence);
                            // Uses the same typeName rule as the incoming correspondence branch:
                            // null or empty keeps everything, otherwise an exact match is
                            // required.
                            infoList.AddRange(draftCorrespondence.Packages.Where(package => IsKnownPackageType(package.Type)).Where(package => string.IsNullOrEmpty(typeName) || typeName == package.TypeName).Select(package => GetDraftPackageInfo(bcKey, package)));
                            break;
                        default:
                            return null;
                    }

                    break;
                // Issued packages come from the outgoing list, again filtered by stateFilter.
                case ProjectTransmittalListType.Issued:
                    logScope.Log("Client.Operations.GetOutgoingPackageList ({0}, {1})", filter, bcKey);
                    switch (filter)
                    {
                        case ListFilterTypes.All:
                            var allOutgoing = m_wsgClient.Operations.GetOutgoingPackageList(bcKey, packagesIds, null, stateFilter);
                            infoList.AddRange(allOutgoing.Packages.Where(package => IsKnownPackageType(package.Type)).Select(package => GetOutgoingPackageInfo(bcKey, package)));
                            break;
                        case ListFilterTypes.Transmittal:
                            var outgoingTrasn = m_wsgClient.Operations.GetOutgoingPackageList(bcKey, packagesIds, PackageType.Transmittal, stateFilter);
                            infoList.AddRange(outgoingTrasn.Packages.Where(package => IsKnownPackageType(package.Type)).Select(package => GetOutgoingPackageInfo(bcKey, package)));
                            break;
                        case ListFilterTypes.RFI:
                            var outgoingRFI = m_wsgClient.Operations.GetOutgoingPackageList(bcKey, packagesIds, PackageType.RFI, stateFilter);
                            infoList.AddRange(outgoingRFI.Packages.Where(package => IsKnownPackageType(package.Type)).Select(package => GetOutgoingPackageInfo(bcKey, package)));
                            break;
                        case ListFilterTypes.Correspondence:
                            var outgoingCorrespondence = m_wsgClient.Operations.GetOutgoingPackageList(bcKey, packagesIds, PackageType.Correspondence, stateFilter);
                            infoList.AddRange(outgoingCorrespondence.Packages.Where(package => IsKnownPackageType(package.Type)).Where(package => string.IsNullOrEmpty(typeName) || typeName == package.TypeName).Select(package => GetOutgoingPackageInfo(bcKey, package)));
                            break;
                        default:
                            return null;
                    }

                    break;
                default:
                    return null;
            }

            return infoList.ToArray();
        }

        /// <summary>
        /// Verify whether package type if known by application.
        /// </summary>
        /// <param name="packageType">Package type.</param>
        /// <returns>Returns bool value, true if type is known, otherwise false.</returns>
        private bool IsKnownPackageType(PackageType packageType)
        {
            // Only these three types count as known. Any other PackageType value falls through to
            // false, which removes that package from every dashboard list.
            switch (packageType)
            {
                case PackageType.Transmittal:
                case PackageType.RFI: 
                case PackageType.Correspondence:
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Uses "name surname" only when both parts are non-empty; otherwise it falls back to the
        /// email alone. It appends ", company" whenever companyName is non-null, so an empty
        /// company name leaves a trailing ", ". Example: ("First", "Last", email, "Co") gives
        /// "First Last, Co", while ("First", "", email, null) gives just the email.
        /// </summary>
        private string GetRecipientInfo(string name, string surname, string email, string companyName)
        {
            return string.Format("{0}{1}", !string.IsNullOrEmpty(name) && !string.IsNullOrEmpty(surname) ? string.Format("{0} {1}", name, surname) : email, companyName != null ? ", " + companyName : "");
        }

        private RFIResponseStates ConvertLastResponseStatusToRFIResponseStates(LastAnswerStatus status)
        {
            // Maps the four known answer states. Every other status value falls to NotSent.
            switch (status)
            {
                case LastAnswerStatus.Accepted:
                    return RFIResponseStates.ResponseAccepted;
                case LastAnswerStatus.Rejected:
                    return RFIResponseStates.ResponseRejected;
                case LastAnswerStatus.PreliminarySent:
                    return RFIResponseStates.PreliminaryResponseSent;
                case LastAnswerStatus.Sent:
                    return RFIResponseStates.ResponseSent;
                default:
                    return RFIResponseStates.NotSent;
            }
        }

        /// <summary>
        /// The status checks run in a fixed order: Archived, then Recalled, then Rejected, then
        /// DispatchCompleted. A package that is both archived and recalled therefore shows as
        /// Archived. Rejected applies when there is a rejection date or any recipient rejection.
        /// </summary>
        private PWTransmittalDashboardInfo GetOutgoingPackageInfo(string bcKey, OutgoingPackageListItem package)
        {
            PWTransmittalDashboardInfo info;
            if (package.IsArchived)
            {
                info = new PWTransmittalDashboardInfo(TransmittalStatuses.Archived);
            }
            else if (package.RecallDate.HasValue)
            {
                info = new PWTransmittalDashboardInfo(TransmittalStatuses.Recalled);
            }
            else if (package.RejectedDate.HasValue || package.HasAnyRejections)
            {
                info = new PWTransmittalDashboardInfo(TransmittalStatuses.Rejected);
            }
            else
            {
                info = new PWTransmittalDashboardInfo(TransmittalStatuses.DispatchCompleted);
            }

            // Identity, type and access fields are set before the confidentiality check, so even
            // inaccessible packages still appear with a code, subject and status.
            info.PackageDirection = PackageDirection.Outgoing;
            info.Id = package.Id;
            info.PwTrGuid = package.Id;
            info.Code = package.Code;
            info.Name = package.Subject;
            info.Type = package.Type;
            info.TypeName = package.TypeName;
            info.ConfidentialPackageAccess = package.ConfidentialPackageAccess;

            // For a confidential package the user cannot open, the row keeps only the fields set
            // so far. Classification, dates, counts and recipients stay at their defaults.
            if (package.ConfidentialPackageAccess == ConfidentialPackageAccess.ConfidentialNotAccessible)
            {
                return info;
            }

            info.Classification = package.ClassificationLabel;
            info.BentleyConnectKey = bcKey;
            info.PurposeName = GetPackagePurpose(package.Type, package.Purpose, package.TypeName);
            info.IssueDate = package.IssuedDate;

            info.AcknowledgeDueDate = package.PackageAcknowledgeStatus.DueDate;
            // A missing reminder day count becomes 0, and the response reminder below does the
            // same.
            info.AcknowledgeDueReminderDays = package.PackageAcknowledgeStatus.ReminderDaysCount ?? 0;

            info.ResponseDueDate = package.PackageResponseStatus.DueDate;
            info.ResponseDueReminderDays = package.PackageResponseStatus.ReminderDaysCount ?? 0;

            info.RequiredAcknowledgeCount = package.AcknowledgementsExpected;
            info.RespondersCount = package.ResponsesExpected;

            info.NumberAcknowledged = package.AcknowledgementsReceived;
            info.NumberResponded = package.ResponsesReceived;
            info.NumberOptionalResponded = package.OptionalResponsesReceivedCount;

            // Because && binds tighter than ||, this is true when a responses file exists, or when
            // some but not all expected responses have arrived. With 3 expected: 1 received gives
            // true, 3 received gives false, and 0 received gives false, unless the file exists.
            info.IsInProgress = package.DoesResponsesFileExist || package.ResponsesReceived > 0 && package.ResponsesExpected != package.ResponsesReceived;
            
            info.IsIssuer = package.Issuer;
            info.IsOwner = package.Owned;
            info.RejectedRecipientLinks = package.RejectedRecipientLinks;
            info.DeletedRecipientLinks = package.DeletedRecipientLinksCount;
            
            // Reads info.TransmittalStatus, so the status must already be derived above before
            // this call.
            info.IsOverdue = IsPackageOverdue(info.TransmittalStatus, package);

            if (package.Type == PackageType.RFI)
            {
                info.RFIResponseOverdue = package.ResponseOverdue;
                // The response cycle is clamped to at least 1, so a server value of 0 or below is
                // shown as cycle 1.
                info.RFIResponseCycle = package.CurrentResponseCycle < 1 ? 1 : package.CurrentResponseCycle;

                // A response state is taken only when both the status and the date of the last
                // response are present. A missing LastResponse, status or date counts as NotSent.
                if (package.LastResponse?.Status != null && package.LastResponse.Date != null)
                {
                    info.RFIResponseState = ConvertLastResponseStatusToRFIResponseStates(package.LastResponse.Status.Value);
                }
                else
                {
                    info.RFIResponseState = RFIResponseStates.NotSent;
                }
            }

            // Produces one display string per recipient, keeping the server's order.
            info.RecipientsInfo = package.Recipients.Select(x => GetRecipientInfo(x.Name, x.Surname, x.EmailAddress, x.CompanyName)).ToArray();

            return info;
        }

        private PWTransmittalDashboardInfo GetDraftPackageInfo(string bcKey, DraftPackageListItem package)
        {
            PWTransmittalDashboardInfo info;
            // BeingIssued is the only case that yields DispatchInProgress; every other issue
            // status stays Draft with a sub-state. NotIssued becomes RejectedByReviewer only when
            // the review state is Rejected. Unknown statuses become Draft with None.
            switch (package.IssueStatus)
            {
                case IssueStatus.BeingIssued:
                    info = new PWTransmittalDashboardInfo(TransmittalStatuses.DispatchInProgress, DraftIssuingStates.PackingIssuingInProgress);
                    break;
                case IssueStatus.SentForReview:
                    info = new PWTransmittalDashboardInfo(TransmittalStatuses.Draft, DraftIssuingStates.SentForReview);
                    break;
                case IssueStatus.ReceivedForReview:
                    info = new PWTransmittalDashboardInfo(TransmittalStatuses.Draft, DraftIssuingStates.ReceivedForReview);
                    break;
                case IssueStatus.NotIssued:
                    info = new PWTransmittalDashboardInfo(TransmittalStatuses.Draft, package.ReviewState == DraftReviewState.Rejected ? DraftIssuingStates.RejectedByReviewer : DraftIssuingStates.None);
                    break;
                default:
                    info = new PWTransmittalDashboardInfo(TransmittalStatuses.Draft, DraftIssuingStates.None);
                    break;
            }

            info.PackageDirection = PackageDirection.Draft;
            info.Id = package.Id;
            info.PwTrGuid = package.Id;
            info.Code = package.Code;
            info.Name = package.Subject;
            info.Type = package.Type;
            info.TypeName = package.TypeName;
            info.ConfidentialPackageAccess = package.ConfidentialPackageAccess;

            // Uses the same early return as outgoing packages: an inaccessible confidential draft
            // keeps only its identity, status and access fields.
            if (package.ConfidentialPackageAccess == ConfidentialPackageAccess.ConfidentialNotAccessible)
            {
                return info;
            }

            info.Classification = package.ClassificationLabel;
            info.BentleyConnectKey = bcKey;
            info.CreatedDate = package.CreatedDate;
            info.PurposeName = GetPackagePurpose(package.Type, package.Purpose, package.TypeName);

            // Drafts carry the due-date rules (which rule is active, a fixed date, or days after
            // issue) rather than live acknowledgement and response progress.
            info.AcknowledgeDueActiveType = package.AcknowledgeDueActiveType;
            info.AcknowledgeDueDate = package.AcknowledgeDueDate;
            info.AcknowledgeDueDaysAfterIssue = package.AcknowledgeDueDaysAfterIssue;

            info.ResponseDueActiveType = package.ResponseDueActiveType;
            info.ResponseDueDate = package.ResponseDueDate;
            info.ResponseDueDaysAfterIssue = package.ResponseDueDaysAfterIssue;
            info.IsOwner = package.Owned;

            // Only transmittal drafts get a planned issue date. RFI and correspondence drafts
            // leave IssueDate at its default.
            if (package.Type == PackageType.Transmittal)
            {
                info.IssueDate = package.PlannedIssueStatus.DueDate;
            }

            return info;
        }
    }
}
