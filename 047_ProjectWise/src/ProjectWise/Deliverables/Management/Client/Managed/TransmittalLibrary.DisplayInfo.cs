/*
 * Builds dashboard rows for transmittal packages. GetTransmittalsDisplayInfo picks an incoming,
 * draft or outgoing list call on m_wsgClient by list type and narrows the package type by filter.
 * It keeps only packages that IsKnownPackageType accepts and maps each one through the converter
 * for that direction. GetOutgoingPackageInfo derives a status from the archive, recall and
 * rejection fields, copies dates and counts, and adds response cycle and state for RFI packages.
 * An unrecognised list type or filter yields null rather than an empty array.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security;
using System.Security.Cryptography.X509Certificates;
using BTSTypes;
using BTSTypes.Objects;
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json;
using BTS.Enums;
using ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
   public partial class TransmittalLibrary
   {
        /// <summary>
        /// Returns null when type or filter matches no case, and an empty array when the list call
        /// returns no packages. For example, type Drafts with filter RFI calls GetDraftPackageList
        /// with PackageType.ResponseRequest and converts each package with GetDraftPackageInfo. The
        /// draft calls take no stateFilter, while the incoming and outgoing calls pass it through.
        /// </summary>
        public PWTransmittalDashboardInfo[] GetTransmittalsDisplayInfo(ILogContext logScope, string bcKey, ProjectTransmittalListType type, ListFilterType filter, IEnumerable<Guid> packagesIds, PackageStateFilterType stateFilter)
        {
            var transmittalsInfo = new List<PWTransmittalDashboardInfo>();

            switch (type)
            {
                case ProjectTransmittalListType.Submittals:
                    // The filter and key are logged before the remote call, so the entry is
                    // written even if the call throws.
                    logScope.Log("Client.Operations.GetIncomingPackageList ({0}, {1})", filter, bcKey);
#pragma warning disable 612
                    switch (filter)
                    {
                        case ListFilterType.All:
                            // Passing null as the package type asks for every type, so the
                            // IsKnownPackageType check below is what removes unsupported types
                            // here.
                            var packages = m_wsgClient.Operations.GetIncomingPackageList(bcKey, packagesIds, null, stateFilter)
                               .Packages;
                            // Even for a single-type filter the local type check still runs. Only
                            // Transmittal and ResponseRequest packages ever reach the converters.
                            transmittalsInfo.AddRange(
                                packages.Where(package => IsKnownPackageType(package.Type))
                                    .Select(package => GetIncomingPackageInfo(bcKey, package, package.Type)));
                            break;
                        case ListFilterType.Transmittal:
                            transmittalsInfo.AddRange(
                                m_wsgClient.Operations.GetIncomingPackageList(bcKey, packagesIds, PackageType.Transmittal, stateFilter)
                                    .Packages.Where(package => IsKnownPackageType(package.Type))
                                    .Select(package => GetIncomingPackageInfo(bcKey, package, package.Type)));
                            break;
                        case ListFilterType.RFI:
                            transmittalsInfo.AddRange(
                                m_wsgClient.Operations.GetIncomingPackageList(bcKey, packagesIds, PackageType.ResponseRequest, stateFilter)
                                    .Packages.Where(package => IsKnownPackageType(package.Type))
                                    .Select(package => GetIncomingPackageInfo(bcKey, package, package.Type)));
                            break;
                        default:
                            return null;
                    }
#pragma warning restore 612
                    return transmittalsInfo.ToArray();
                case ProjectTransmittalListType.Drafts:
                    logScope.Log("Client.Operations.GetDraftPackageList ({0}, {1})", filter, bcKey);
                    // Unlike the other two branches, this switch needs no warning suppression.
                    switch (filter)
                    {
                        case ListFilterType.All:
                            transmittalsInfo.AddRange(
                                m_wsgClient.Operations.GetDraftPackageList(bcKey, packagesIds)
                                    .Packages.Where(package => IsKnownPackageType(package.Type))
                                    .Select(package => GetDraftPackageInfo(bcKey, package, package.Type)));
                            break;
                        case ListFilterType.Transmittal:
                            transmittalsInfo.AddRange(
                                m_wsgClient.Operations.GetDraftPackageList(bcKey, packagesIds, PackageType.Transmittal).Packages.Where(
                                    package => IsKnownPackageType(package.Type))
                                    .Select(package => GetDraftPackageInfo(bcKey, package, package.Type)));
                            break;
                        case ListFilterType.RFI:
                            transmittalsInfo.AddRange(
                                m_wsgClient.Operations.GetDraftPackageList(bcKey, packagesIds, PackageType.ResponseRequest).Packages.Where(
                                    package => IsKnownPackageType(package.Type))
                                    .Select(package => GetDraftPackageInfo(bcKey, package, package.Type)));
                            break;
                        default:
                            return null;
                    }
                    return transmittalsInfo.ToArray();
                case ProjectTransmittalListType.Issued:
                    logScope.Log("Client.Operations.GetOutgoingPackageList ({0}, {1})", filter, bcKey);
#pragma warning disable 612
                    switch (filter)
                    {
                        case ListFilterType.All:
                            transmittalsInfo.AddRange(
                                m_wsgClient.Operations.GetOutgoingPackageList(bcKey, packagesIds, null, stateFilter)
                                    .Packages.Where(package => IsKnownPackageType(package.Type))
                                    .Select(package => GetOutgoingPackageInfo(bcKey, package, package.Type)));
                            break;
                        case ListFilterType.Transmittal:
                            transmittalsInfo.AddRange(
                                m_wsgClient.Operations.GetOutgoingPackageList(bcKey, packagesIds, PackageType.Transmittal, stateFilter)
                                    .Packages.Where(package => IsKnownPackageType(package.Type))
                                    .Select(package => GetOutgoingPackageInfo(bcKey, package, package.Type)));
                            break;
                        case ListFilterType.RFI:
                            transmittalsInfo.AddRange(
                                m_wsgClient.Operations.GetOutgoingPackageList(bcKey, packagesIds, PackageType.ResponseRequest, stateFilter)
                                    .Packages.Where(package => IsKnownPackageType(package.Type))
                                    .Select(package => GetOutgoingPackageInfo(bcKey, package, package.Type)));
                            break;
                        default:
                            return null;
                    }
#pragma warning restore 612
                    return transmittalsInfo.ToArray();
            }

            // Reached only when type is none of Submittals, Drafts or Issued.
            return null;
        }


        /// <summary>
        /// Accepts exactly Transmittal and ResponseRequest. Request, Response and every other
        /// value, ResponseRequestWP included, fall through to the default and return false.
        /// </summary>
        private bool IsKnownPackageType(PackageType packageType)
        {
            switch (packageType)
            {
                case PackageType.Transmittal:
                case PackageType.ResponseRequest:
                    return true;
#pragma warning disable 612
                case PackageType.Request:
#pragma warning restore 612
                case PackageType.Response:
                default:
                    //unknown transmittal type
                    return false;
            }
        }

        #region Transmittal Info
        /// <summary>
        /// With name N, surname S and company C the result is "N S, C". If either name part is null
        /// or empty, the email is used instead of both parts. A null company adds nothing, but an
        /// empty company string still appends ", ".
        /// </summary>
        private string GetRecipientInfo(string name, string surname, string email, string companyName)
        {
            return string.Format("{0}{1}",
                !string.IsNullOrEmpty(name) && !string.IsNullOrEmpty(surname) ? string.Format("{0} {1}", name, surname) : email,
                companyName == null ? "" : ", " + companyName);
        }

        /// <summary>
        /// ResponseRecalled maps to PreliminaryResponseSent rather than to a recalled state. Any
        /// status not listed, including values added later, maps to NotSent.
        /// </summary>
        private RFIResponseStates ConvertLastResponseStatusToRFIResponseStates(LastAnswerStatus status)
        {
            switch (status)
            {
                case LastAnswerStatus.Accepted:
                    return RFIResponseStates.ResponseAccepted;
                case LastAnswerStatus.Rejected:
                    return RFIResponseStates.ResponseRejected;
                case LastAnswerStatus.ResponseRecalled:
                    return RFIResponseStates.PreliminaryResponseSent;
                case LastAnswerStatus.ResponseSent:
                    return RFIResponseStates.ResponseSent;
                default:
                    return RFIResponseStates.NotSent;
            }
        }

        /// <summary>
        /// Converts one outgoing list item into a dashboard row. The status is chosen first and
        /// passed to the constructor, and the overdue check later reads that status back.
        /// </summary>
        private PWTransmittalDashboardInfo GetOutgoingPackageInfo(string bcKey, OutgoingPackageListItem package, PackageType packageType)
        {
            // ResponseRequestWP counts as RFI here. It never arrives through
            // GetTransmittalsDisplayInfo, because IsKnownPackageType rejects it.
            var isRFI = packageType == PackageType.ResponseRequest || packageType == PackageType.ResponseRequestWP;

            PWTransmittalDashboardInfo pwT;

            // The checks run in precedence order. A package that is both archived and recalled
            // shows as Archived, and one that is recalled and rejected shows as Recalled. Only a
            // package with none of these flags gets DispatchCompleted.
            if (package.IsArchived)
            {
                pwT = new PWTransmittalDashboardInfo(TransmittalStatuses.Archived, isRFI);
            }
            else if (package.RecallDate != null)
            {
                pwT = new PWTransmittalDashboardInfo(TransmittalStatuses.Recalled, isRFI);
            }
            else if (package.RejectedDate != null || package.HasAnyRejections)
            {
                pwT = new PWTransmittalDashboardInfo(TransmittalStatuses.Rejected, isRFI);
            }
            else
            {
                pwT = new PWTransmittalDashboardInfo(TransmittalStatuses.DispatchCompleted, isRFI);
            }

            pwT.PackageDirection = PackageDirection.Outgoing;

            pwT.Id = package.Id;
            // Id and PwTrGuid both carry the same package identifier.
            pwT.PwTrGuid = package.Id;
            pwT.Code = package.Code;
            pwT.Name = package.Subject;
            pwT.ConfidentialPackageAccess = package.ConfidentialPackageAccess;

            // For hidden confidential packages only id, code, subject, access level, direction and
            // status are filled. Every later field keeps the value the constructor gave it.
            if (package.ConfidentialPackageAccess == ConfidentialPackageAccess.Hide)
            {
                return pwT;
            }

            pwT.Classification = package.ClassificationLabel;
            pwT.BentleyConnectKey = bcKey;

            pwT.PurposeName = GetPackagePurposeName(packageType, package.Purpose);
            pwT.IssueDate = package.IssuedDate;
            pwT.AcknowledgeDueDate = package.PackageAcknowledgeStatus.DueDate;
            // A missing reminder count becomes 0. Both PackageAcknowledgeStatus and
            // PackageResponseStatus are dereferenced without a null check, so they must be
            // present.
            pwT.AcknowledgeDueReminderDays = package.PackageAcknowledgeStatus.ReminderDaysCount ?? 0;
            pwT.ResponseDueDate = package.PackageResponseStatus.DueDate;
            pwT.ResponseDueReminderDays = package.PackageResponseStatus.ReminderDaysCount ?? 0;
            pwT.RequiredAcknowledgeCount = package.AcknowledgementsExpected;
            pwT.RespondersCount = package.ResponsesExpected;
            pwT.NumberAcknowledged = package.AcknowledgementsReceived;
            pwT.NumberResponded = package.ResponsesReceived;
            // && binds tighter than ||. With 1 of 3 responses received the package is in progress,
            // with 3 of 3 or 0 of 3 it is not, and a responses file marks it in progress in every
            // case.
            pwT.IsInProgress = package.DoesResponsesFileExist ||
                               package.ResponsesReceived > 0 && package.ResponsesExpected != package.ResponsesReceived;
            pwT.IsIssuer = package.Issuer;
            pwT.IsOwner = package.Owned;
            pwT.RejectedRecipientLinks = package.RejectedRecipientLinks;
            pwT.DeletedRecipientLinks = package.DeletedRecipientLinksCount;
            // Depends on TransmittalStatus being set by the constructor above, so moving the
            // status assignment later would change this result.
            pwT.IsOverdue = IsPackageOverdue(pwT.TransmittalStatus, package);
            if (isRFI)
            {
                pwT.RFIResponseOverdue = package.ResponseOverdue;
                // A cycle of 0 or below is shown as 1. For example, 0 gives 1 and 2 stays 2.
                pwT.RFIResponseCycle = package.CurrentResponseCycle < 1 ? 1 : package.CurrentResponseCycle;
                var lastResponse = package.LastResponse;
                // The null-conditional makes a missing last response count as NotSent without
                // evaluating Date. A response with a status but no date is also treated as
                // NotSent.
                if (lastResponse?.Status == null || !lastResponse.Date.HasValue)
                {
                    pwT.RFIResponseState = RFIResponseStates.NotSent;
                }
                else
                {
                    pwT.RFIResponseState = ConvertLastResponseStatusToRFIResponseStates(lastResponse.Status.Value);
                }
            }

            // One display string per recipient, in the order the list item supplies them.
            pwT.RecipientsInfo = package.Recipients.Select(x => GetRecipientInfo(x.Name, x.Surname, x.EmailAddress, x.CompanyName)).ToArray();
            return pwT;
        }
        #endregion
    }
}
