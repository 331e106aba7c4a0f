/*
 * Summary of one transmittal or RFI for a dashboard listing: status, dates, due-date settings,
 * acknowledgement and response counts, and the current user's relation to it. Both constructors
 * set the status and RFI flag. The three-argument one records the draft issuing state only while
 * the status is Draft or DispatchInProgress; otherwise DraftIssuingState keeps its default. All
 * other members are assigned after construction, and IsOverdue can only be set from within its
 * assembly.
 */
using System;
using BRIRIBEX.Model.Enum;
using BTSTypes;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    using Properties;
    using BRIRIBEX.Model;
    using BTSTypes.Operation.GetOutgoingPackage;
    using System.Security.Cryptography;
    using BTSTypes.Operations;
    public class PWTransmittalDashboardInfo
    {
        public string[] RecipientsInfo;
        /// <summary>
        /// Defaults to 1 rather than 0.
        /// </summary>
        public int RFIResponseCycle = 1;
        public PWTransmittalDashboardInfo(TransmittalStatuses trStatus, bool isRFI = false)
        {
            TransmittalStatus = trStatus;
            IsRFI = isRFI;
        }

        public PWTransmittalDashboardInfo(TransmittalStatuses trStatus, DraftIssuingStates draftIssuingState, bool isRFI = false)
            : this(trStatus, isRFI)
        {
            // For example, Draft keeps the passed state, while any other status, such as one past
            // dispatch, ignores the argument.
            if (trStatus == TransmittalStatuses.Draft || trStatus == TransmittalStatuses.DispatchInProgress)
            {
                DraftIssuingState = draftIssuingState;
            }
        }

        public PackageDirection PackageDirection { get; set; }
        public bool IsRFI { get; set; }

        public string Name { get; set; }
        public string Classification { get; set; }

        public string Code { get; set; }
        public string BentleyConnectKey { get; set; } // if exists - transmittal is connected to DxM package
        public Guid Id { get; set; }
        public int PwPrId { get; set; }

        public DateTime? IssueDate { get; set; }
        public DateTime? RecalledDate { get; set; }

        /// <summary>
        /// Each due group pairs an ActiveDueDateType with both a fixed date and a days-after-issue
        /// count, all three nullable.
        /// </summary>
        public ActiveDueDateType? AcknowledgeDueActiveType { get; set; }
        public DateTime? AcknowledgeDueDate { get; set; }
        public int? AcknowledgeDueDaysAfterIssue { get; set; }

        public ActiveDueDateType? ResponseDueActiveType { get; set; }
        public DateTime? ResponseDueDate { get; set; }
        public int? ResponseDueDaysAfterIssue { get; set; }

        public DateTime? AdvisoryResponseDueDate { get; set; }

        /// <summary>
        /// The reminder day counts are non-nullable, unlike the due settings above.
        /// </summary>
        public int ResponseDueReminderDays { get; set; }
        public int AcknowledgeDueReminderDays { get; set; }

        public DateTime? CreatedDate { get; set; }

        public int RequiredAcknowledgeCount { get; set; }
        public int RespondersCount { get; set; }

        public bool IsAckRequired { get; set; }
        public bool IsAcknowledged { get; set; }

        public bool IsResponded { get; set; }
        public bool IsInProgress { get; set; }

        // recipient link rejection state
        public int RejectedRecipientLinks { get; set; }

        // removed links
        public int DeletedRecipientLinks { get; set; }

        // ack
        public int NumberAcknowledged { get; set; }

        public bool IsResponseRequired { get; set; }
        public bool IsApprovalRequested { get; set; }
        public int NumberResponded { get; set; }


        public string PurposeName { get; set; }
        public bool IsAssignedToMe { get; set; }
        public TransmittalStatuses TransmittalStatus;
        public DraftIssuingStates DraftIssuingState;
        /// <summary>
        /// Internal setter: code outside this assembly can read it but not change it.
        /// </summary>
        public bool IsOverdue { get; internal set; }

        public Guid? PwTrGuid;
        public string ExternalPackageId { get; set; }
        public Guid? Reviewer;
        public Guid? SenderForReview;

        public RFIResponseStates RFIResponseState;
        public int RFIResponseOverdue;
        public bool IsAdditional;
        public bool IsIssuer;
        public bool IsOwner;

        public bool CanUseContent;
        public ConfidentialPackageAccess ConfidentialPackageAccess;
    }
}
