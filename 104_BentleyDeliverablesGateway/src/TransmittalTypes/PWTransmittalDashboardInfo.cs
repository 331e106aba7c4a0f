/*
 * Flattens one package into a dashboard row. It holds status, type, naming, issue and recall
 * dates, acknowledge and response schedules, counts, role flags and access level. The status is
 * fixed at construction. The two-argument constructor keeps a draft issuing state only for
 * packages that are still drafts or being dispatched. Everything else is filled in afterwards
 * through public fields and setters, and IsOverdue can be set only inside this assembly.
 */
using System;
using BRIRIBEX.Model.Enum;

namespace Bentley.Deliverables.Gateway.TransmittalTypes {
    public class PWTransmittalDashboardInfo {
        public string[] RecipientsInfo;
        public PackageDirection PackageDirection { get; set; }
        public TransmittalStatuses TransmittalStatus;
        public DraftIssuingStates DraftIssuingState;
        public PackageType Type { get; set; }
        public string TypeName { get; set; }
        public string Name { get; set; }
        public string Classification { get; set; }
        public string Code { get; set; }
        public string BentleyConnectKey { get; set; }
        public Guid Id { get; set; }
        public int PwPrId { get; set; }
        public DateTime? IssueDate { get; set; }
        public DateTime? RecalledDate { get; set; }
        public ActiveDueDateType? AcknowledgeDueActiveType { get; set; }
        public DateTime? AcknowledgeDueDate { get; set; }
        public int? AcknowledgeDueDaysAfterIssue { get; set; }
        public ActiveDueDateType? ResponseDueActiveType { get; set; }
        public DateTime? ResponseDueDate { get; set; }
        public int? ResponseDueDaysAfterIssue { get; set; }
        public DateTime? AdvisoryResponseDueDate { get; set; }
        /// <summary>
        /// Plain int, so zero stands for an unset reminder, unlike the -1 used by PWScheduleEntry.
        /// </summary>
        public int ResponseDueReminderDays { get; set; }
        public int AcknowledgeDueReminderDays { get; set; }
        
        public DateTime? CreatedDate { get; set; }

        public int RequiredAcknowledgeCount { get; set; }

        public int RespondersCount { get; set; }

        public bool IsAckRequired { get; set; }
        public bool IsAcknowledged { get; set; }
        public bool IsResponded { get; set; }

        /// <summary>
        /// Starts at 1 for every row, whichever constructor is used.
        /// </summary>
        public int RFIResponseCycle = 1;
        public bool IsInProgress { get; set; }
        public int RejectedRecipientLinks { get; set; }
        public int DeletedRecipientLinks { get; set; }
        public int NumberAcknowledged { get; set; }
        public bool IsResponseRequired { get; set; }
        public bool IsApprovalRequested { get; set; }
        public int NumberResponded { get; set; }
        public int NumberOptionalResponded { get; set; }
        public string PurposeName { get; set; }

        public RFIResponseStates RFIResponseState;
        public bool IsAssignedToMe { get; set; }
        public Guid? PwTrGuid;
        public Guid? Reviewer;
        public Guid? SenderForReview;
        public string ExternalPackageId { get; set; }
        public bool IsAdditional;
        public bool IsIssuer;
        public bool IsOwner;
        public bool CanUseContent;

        public int RFIResponseOverdue;

        public PWTransmittalDashboardInfo(TransmittalStatuses trStatus) {
            TransmittalStatus = trStatus;
        }
        /// <summary>
        /// For any other status DraftIssuingState keeps its default enum value, whatever was
        /// passed. Example: DispatchCompleted with PackingIssuingInProgress leaves the default.
        /// </summary>
        public PWTransmittalDashboardInfo(TransmittalStatuses trStatus, DraftIssuingStates draftIssuingState)
            : this(trStatus) {
            if (trStatus == TransmittalStatuses.Draft || trStatus == TransmittalStatuses.DispatchInProgress) {
                DraftIssuingState = draftIssuingState;
            }
        }

        public BRIRIBEX.Model.Enum.ConfidentialPackageAccess ConfidentialPackageAccess;
        /// <summary>
        /// Only code in this assembly can set it; outside callers read it.
        /// </summary>
        public bool IsOverdue { get; internal set; }
    }
}
