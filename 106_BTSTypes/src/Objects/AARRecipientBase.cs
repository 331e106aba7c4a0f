/*
 * Holds one recipient's state: whether an acknowledgement or a response is required, nullable
 * dates for acknowledgement, response and rejection, who rejected it and why, and the participant
 * it refers to. AARRecipient adds the collection of that recipient's responses.
 */
using System;
using System.Collections.Generic;
using Microsoft.WindowsAzure.Storage.Blob;
using Microsoft.WindowsAzure.Storage;

namespace BTSTypes.Objects
{
    public class AARRecipientBase
    {
        public Guid Id { get; set; }
        
        public DateTime? AcknowledgedDate { get; set; }

        public DateTime? RespondedDate { get; set; }

        public DateTime? RejectedDate { get; set; }

        public String RejectReason { get; set; }

        public String RejectedBy { get; set; }

        public bool IsAcknowledgeRequired { get; set; }

        public bool IsResponseRequired { get; set; }

        public string Comment { get; set; }

        public bool IsAdvisoryRecipient { get; set; }

        public bool IsStandartRecipient { get; set; }

        public AARParticipant ProjectParticipant { get; set; }
    }

    public sealed class AARRecipient : AARRecipientBase
    {
        public ICollection<AARResponse> Responses { get; set; }
    }
}
