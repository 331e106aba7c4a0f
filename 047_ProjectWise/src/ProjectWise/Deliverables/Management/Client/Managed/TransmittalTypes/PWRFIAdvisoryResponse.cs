/*
 * Data holder for one advisor's answer to an RFI: the advisor recipient, answer status and text,
 * due and answered dates, attachments, custom attributes, deletion and ownership flags, and the
 * person to respond to.
 */
using System;
using BTSTypes.Operations;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    using BRIRIBEX.Model.Enum;
    using ProjectWise.Deliverables.Management.Client.Managed.Helpers;
    using ProjectWise.Deliverables.Management.Client.Managed.Properties;

    public class PWRFIAdvisoryResponse
    {
        public Guid Id;
        public PWTrRecipient AdvisorRecipient;
        public PWAdvisoryAnswerStatus Status;
        public string Text;

        public DateTime AnswerDueDate;
        /// <summary>
        /// Nullable, unlike the non-nullable AnswerDueDate above.
        /// </summary>
        public DateTime? AnsweredDate;
        public PWResponseAttachment[] Attachments;

        public bool IsDeleted;
        public bool IsAddedByMe;

        public PWRFIAttribute[] CustomAttributes;
        public PWTrExternalPerson RespondTo;
    }
}
