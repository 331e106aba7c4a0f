/*
 * Data shapes for RFI work: internal participant permissions, attachments, recipients (with an
 * RFI-specific subtype adding type and rejection details), advisory responses and the main
 * response, which in the shown mapping refers to its recipient by the recipient's Uri.
 */
using System;
using BRIRIBEX.Model.Enum;
using BTSTypes;

namespace TransmittalTypes
{
    public class PWInternalParticipantPermissions
    {
        public PWTrInternalPerson[] Users;
        public PWTrParticipant[] Participants;
        public PWTrRole[] Roles;
    }

    public class PWRFIAttachment : IGuidObject
    {
        public Guid FileId;
        public Guid PWAttachmentGuid;
        public Guid BindingId;
        public string FileName;
        public string FileType;
        public string FileUri;
        public PWAttachmentState State;
        public Guid ItemId { get; set; }
        /// <summary>
        /// Starts at -1 unless set.
        /// </summary>
        public int PwSequenceNo = -1;
    }

    public class PWTrRecipient : IUriObject
    {
        /// <summary>
        /// PWForwardedRFIInfo fills this with the recipient's id as text, and
        /// PWRFIResponse.RecipientId stores the same string.
        /// </summary>
        public string Uri { get; set; }

        public PWTrExternalPerson Person;
        public bool NeedsToAcknowledge;
        public bool NeedsToRespond;
        public bool IsAdvisory;
        public bool HasResponded;
        /// <summary>
        /// Filled from the rejected and acknowledged dates, with rejection taking priority.
        /// </summary>
        public PWAckStatus AckStatus;
        public DateTime? AcknowledgedOn;
        public string Comment;
        public bool IsFromDxM;
    }

    public class PWRFIRecipient : PWTrRecipient
    {
        public RFIRecipientType Type;
        public DateTime? RejectedDate { get; set; }
        public string RejectReason { get; set; }
    }

    public class PWRFIAdvisoryResponse
    {
        public Guid Id;
        public PWTrRecipient AdvisorRecipient;
        public AdvisoryAnswerStatus Status;
        public String Text;
        public DateTime AnswerDueDate;
        public DateTime? AnsweredDate;
        public PWResponseAttachment[] Attachments;
        public bool IsDeleted;
    }

    public class PWRFIResponse
    {
        public Guid Id;
        /// <summary>
        /// Holds the Uri of the responding recipient, or null when no main recipient was found.
        /// </summary>
        public string RecipientId;
        public String Text;
        public PackageQuestionAnswerType Type;
        public DateTime? ExpectedResponseDate;
        public PWResponseAttachment[] Attachments;
        /// <summary>
        /// Advisory answers sit beside the main answer; PWForwardedRFIInfo does not fill them.
        /// </summary>
        public PWRFIAdvisoryResponse[] AdvisoryResponses;
        public int Iteration;
        public DateTime? AnswerDueDate;
        public DateTime? AnsweredDate;
        public String ReactionText;
        public PWTrExternalPerson ReactedBy;
        public PackageQuestionAnswerReactionType? ReactionType;
        public DateTime? ReactedDate;
        public DateTime? ReactionDueDate;
    }
}
