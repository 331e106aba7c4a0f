/*
 * Data shape for a package recipient. It holds nullable dates for acknowledgement, response and
 * rejection, the reject reason and author as strings, flags for whether acknowledgement and
 * response are required, and a comment.
 */
using System;
using WSGSharp;

namespace BTSTypes
{
    public class PackageRecipient : BtsEntity
    {
        public DateTime? AcknowledgedDate { get; set; }

        public DateTime? RespondedDate { get; set; }

        public DateTime? RejectedDate { get; set; }

        public string RejectReason { get; set; }

        public string RejectedBy { get; set; }

        public bool IsAcknowledgeRequired { get; set; }

        public bool IsResponseRequired { get; set; }

        public string Comment { get; set; }
    }
}
