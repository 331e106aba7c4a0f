/*
 * Builds PWForwardedTrInfo summaries from outgoing packages. Header fields are copied and
 * recipient counts are derived. The status is worked out through PWTransmittal.GetTrStatus.
 * Forwarded-response consolidation data is converted into PWForwardedResponsesConsolidationInfo
 * and PWCopiedResponse lists. The collection overload calls the single-package converter once per
 * package, in order. Attachments, attributes and forwarded packages are not filled here.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using BRIRIBEX.Model.Enum;
using BTSTypes;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public class PWForwardedTrInfo
    {
        public Guid? Id;
        public string BentleyConnectKey;
        public string Subject;
        public DateTime? AcknowledgeDueDate;
        /// <summary>
        /// Zero when the package has no reminder count, as is ResponseDueReminderDaysCount.
        /// </summary>
        public int AcknowledgeDueReminderDaysCount;
        public DateTime? ResponseDueDate;
        public int ResponseDueReminderDaysCount;
        public DateTime? IssuedDate;
        public PWTrExternalPerson IssuedBy;
        public IssueStatus IssueStatus;
        public string PurposeName;
        public ReviewState ReviewState;
        /// <summary>
        /// Expected counts leave out recipients who rejected and recipients whose project link
        /// invite was revoked or deleted. The received counts leave out only those who rejected.
        /// Example: A must acknowledge and has acknowledged; B must acknowledge, has acknowledged,
        /// and has a revoked invite. That gives 1 expected and 2 received.
        /// </summary>
        public int AcknowledgmentsExpected;
        public int AcknowledgmentsReceived;
        public int ResponsesExpected;
        public int ResponsesReceived;
        public TransmittalStatuses TransmittalStatus;
        /// <summary>
        /// Counted from the invite resolution alone; a recipient with no invite is counted in
        /// neither this nor DeletedRecipientLinks.
        /// </summary>
        public int RejectedRecipientLinks;
        public int DeletedRecipientLinks;
        public ICollection<PWForwardedResponsesConsolidationInfo> ForwardedResponsesConsolidationInfos;
        public string Code;
        public bool IsResponseRequired;
        /// <summary>
        /// True when any recipient holds at least one response whose type is not Acknowledgment;
        /// acknowledgements alone leave it false.
        /// </summary>
        public bool AnyResponseAvailable;
        public bool IsConfidential;

        public PWForwardedTrInfo(string bcKey, string subject)
        {
            BentleyConnectKey = bcKey;
            Subject = subject;
        }


        /// <summary>
        /// Inclusion of attachments, attributes and forwarded packages is still the callers responsibly.
        /// </summary>
        internal static PWForwardedTrInfo From(string bcKey,
                                               OutgoingPackage package)
        {
            // Every count walks PackageRecipients separately, and every flag and count comes only
            // from the package passed in, with nothing taken from other packages.
            var trInfo = new PWForwardedTrInfo(bcKey, package.Name)
            {
                Id = package.Id,
                AcknowledgeDueDate = package.AcknowledgeDueDate,
                ResponseDueDate = package.ResponseDueDate,
                IssuedDate = package.IssuedDate,
                IssueStatus = package.IssueStatus,
                PurposeName = package.PurposeName,
                ReviewState = package.ReviewState,
                AcknowledgmentsExpected =
                    package.PackageRecipients.Count(pr => pr.IsAcknowledgeRequired
                                                          && pr.RejectedDate == null
                                                          && (pr.ProjectLinkInvite == null
                                                              || (pr.ProjectLinkInvite.Resolution != ProjectLinkInviteResolution.Revoked
                                                                  && pr.ProjectLinkInvite.Resolution != ProjectLinkInviteResolution.Deleted))),
                AcknowledgmentsReceived =
                    package.PackageRecipients.Count(pr => pr.AcknowledgedDate != null
                                                          && pr.RejectedDate == null),
                ResponsesExpected =
                    package.PackageRecipients.Count(pr =>
                                                    pr.IsResponseRequired
                                                    && pr.RejectedDate == null
                                                    && (pr.ProjectLinkInvite == null
                                                        || (pr.ProjectLinkInvite.Resolution != ProjectLinkInviteResolution.Revoked
                                                            && pr.ProjectLinkInvite.Resolution != ProjectLinkInviteResolution.Deleted))),
                ResponsesReceived =
                    package.PackageRecipients.Count(pr => pr.RespondedDate != null
                                                          && pr.RejectedDate == null),
                AnyResponseAvailable = package.PackageRecipients.Any(
                                           pr => pr.Responses.Any(
                                               res => res.ResponseType.Type
                                                      != ResponseType.Acknowledgment)),
                ResponseDueReminderDaysCount = package.ResponseDueReminderDaysCount ?? 0,
                AcknowledgeDueReminderDaysCount = package.AcknowledgeDueReminderDaysCount ?? 0,
                TransmittalStatus = GetTrStatus(package),
                RejectedRecipientLinks =
                    package.PackageRecipients.Count(
                        rec => rec.ProjectLinkInvite?.Resolution == ProjectLinkInviteResolution.Revoked),
                DeletedRecipientLinks =
                    package.PackageRecipients.Count(
                        rec => rec.ProjectLinkInvite?.Resolution == ProjectLinkInviteResolution.Deleted),
                ForwardedResponsesConsolidationInfos =
                    PWForwardedResponsesConsolidationInfo.From(package.ForwardedResponsesConsolidationInfos),
                Code = package.Code,
                IsResponseRequired = package.IsResponseRequired,
                IsConfidential = package.IsConfidential,
                IssuedBy = PWTrExternalPerson.Create(package.IssuedBy, true)
            };


            return trInfo;
        }

        /// <summary>
        /// Results are built eagerly into a list, so packages is enumerated once and the output
        /// keeps the input order.
        /// </summary>
        public static IEnumerable<PWForwardedTrInfo> From(string bcKey,
                                                          IEnumerable<OutgoingPackage> packages)
        {
            var infos = new List<PWForwardedTrInfo>();
            foreach (var package in packages)
            {
                infos.Add(From(bcKey, package));
            }
            return infos;
        }

        /// <summary>
        /// The rejection check is passed as a delegate, so the recipient scan runs only if
        /// PWTransmittal.GetTrStatus invokes it.
        /// </summary>
        private static TransmittalStatuses GetTrStatus(OutgoingPackage tr)
        {
            return PWTransmittal.GetTrStatus(tr.IssuedDate,
                                             tr.IssueStatus,
                                             tr.RecalledDate,
                                             () => tr.PackageRecipients.Any(x => x.RejectedDate != null));
        }
    }

    /// <summary>
    /// Client copy of one participant's consolidation settings for forwarded responses, along with
    /// the responses already copied.
    /// </summary>
    public class PWForwardedResponsesConsolidationInfo
    {
        public ICollection<PWCopiedResponse> CopiedResponses;
        public bool IsAutoConsolidateEnabled;
        public Guid ProjectParticipantId;

        /// <summary>
        /// Produces one entry per input item, in input order, and each entry's copied responses are
        /// converted by PWCopiedResponse.From.
        /// </summary>
        public static ICollection<PWForwardedResponsesConsolidationInfo> From(
            ICollection<BTSTypes.ForwardedResponsesConsolidationInfo> consolidationInfos)
        {
            var pwConsolidationInfos = new List<PWForwardedResponsesConsolidationInfo>();

            foreach (var item in consolidationInfos)
            {
                PWForwardedResponsesConsolidationInfo consolidationInfo = new PWForwardedResponsesConsolidationInfo
                                                                          {
                                                                              IsAutoConsolidateEnabled = item.IsAutoConsolidateEnabled,
                                                                              ProjectParticipantId = item.ProjectParticipantId,
                                                                              CopiedResponses = PWCopiedResponse.From(
                                                                                  item.CopiedResponses)
                                                                          };

                pwConsolidationInfos.Add(consolidationInfo);
            }

            return pwConsolidationInfos;
        }
    }

    /// <summary>
    /// Records which response was copied and when.
    /// </summary>
    public class PWCopiedResponse
    {
        public DateTime CopiedDate;


        public Guid Id;

        /// <summary>
        /// Copies each response's id and copied date into a new list, one entry per input, keeping
        /// the order.
        /// </summary>
        public static ICollection<PWCopiedResponse> From(ICollection<CopiedResponse> copiedResponses)
        {
            var pwCopiedResponses = new List<PWCopiedResponse>();

            foreach (var copiedResponse in copiedResponses)
            {
                PWCopiedResponse pwCopiedResponse = new PWCopiedResponse
                                                    {
                                                        CopiedDate = copiedResponse.CopiedDate,
                                                        Id = copiedResponse.Id
                                                    };

                pwCopiedResponses.Add(pwCopiedResponse);
            }

            return pwCopiedResponses;
        }
    }
}
