/*
 * Holds the summary of one transmittal for a dashboard: status, identifiers, dates,
 * acknowledgement and response due settings and counts, RFI response state, and the current user's
 * relation to it. Both constructors set the status and the RFI flag. The second also records a
 * draft issuing state, but only when the status is Draft or DispatchInProgress; otherwise
 * DraftIssuingState keeps its default value.
 */
using System;
using BRIRIBEX.Model.Enum;

namespace TransmittalTypes
{
    public class PWTransmittalDashboardInfo
    {
        public PWTransmittalDashboardInfo(TransmittalStatuses trStatus,
            bool isRFI = false)
        {
            this.TransmittalStatus = trStatus;
            this.IsRFI = isRFI;
        }

        public PWTransmittalDashboardInfo(TransmittalStatuses trStatus,
            DraftIssuingStates draftIssuingState,
            bool isRFI = false) : this(trStatus, isRFI)
        {
            // Example: status Draft stores the given draftIssuingState, while any status other
            // than these two leaves DraftIssuingState at the enum's default.
            if (trStatus == TransmittalStatuses.Draft ||
                trStatus == TransmittalStatuses.DispatchInProgress)
            {
                this.DraftIssuingState = draftIssuingState;
            }
        }

        public string[] RecipientsInfo;

        public TransmittalStatuses TransmittalStatus;

        public DraftIssuingStates DraftIssuingState;

        /// <summary>
        /// Null until a Guid is assigned; Reviewer and SenderForReview likewise start as null.
        /// </summary>
        public Guid? PwTrGuid = null;

        public string Name { get; set; }

        public string Classification { get; set; }

        public string Code { get; set; }

        public string BentleyConnectKey { get; set; }

        public string Id { get; set; }

        public int PwPrId { get; set; }

        public DateTime? IssueDate { get; set; }

        public DateTime? RecalledDate { get; set; }

        /// <summary>
        /// Acknowledge and response due settings each come as a nullable active type, a nullable
        /// fixed date and a nullable days-after-issue count, so unset parts stay null.
        /// </summary>
        public ActiveDueDateType? AcknowledgeDueActiveType { get; set; }

        public DateTime? AcknowledgeDueDate { get; set; }

        public int? AcknowledgeDueDaysAfterIssue { get; set; }

        public ActiveDueDateType? ResponseDueActiveType { get; set; }

        public DateTime? ResponseDueDate { get; set; }

        public int? ResponseDueDaysAfterIssue { get; set; }

        public DateTime? AdvisoryResponseDueDate { get; set; }

        public int ResponseDueReminderDays { get; set; }

        public int AcknowledgeDueReminderDays { get; set; }

        public DateTime? CreatedDate { get; set; }

        public int RequiredAcknowledgeCount { get; set; }

        public int RespondersCount { get; set; }

        public Guid? Reviewer = null;

        public Guid? SenderForReview = null;

        public bool IsRFI { get; set; }

        public bool IsAckRequired { get; set; }

        public bool IsAcknowledged { get; set; }

        public bool IsResponded { get; set; }

        public bool IsInProgress { get; set; }

        /// <summary>
        /// These counters start at 0 when nothing is assigned.
        /// </summary>
        public int RejectedRecipientLinks { get; set; } = 0;

        public int DeletedRecipientLinks { get; set; } = 0;

        public int NumberAcknowledged { get; set; } = 0;

        public bool IsResponseRequired { get; set; }

        public int NumberResponded { get; set; } = 0;

        public RFIResponseStates RFIResponseState;

        public int RFIResponseOverdue = 0;

        /// <summary>
        /// Starts at 1, while RFIResponseOverdue starts at 0.
        /// </summary>
        public int RFIResponseCycle = 1;
        public string PurposeName { get; set; }
        public bool IsAdditional;
        public bool IsIssuer;
        public bool IsOwner;
        public bool IsAssignedToMe { get; set; }
        public string ExternalPackageId { get; set; }
    }
}
