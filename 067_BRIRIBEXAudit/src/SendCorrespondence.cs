/*
 * Audit record of sending a correspondence package: the package id, a success flag, the target
 * project link and URI, the intended recipients with their acknowledge and response flags, and
 * each recipient's outcome as a validity flag and error message. Both collections start null,
 * since no constructor creates them.
 */
using System;
using System.Collections.Generic;

namespace BRIRIBEX.Audit
{
    public class SendCorrespondence : ICalraLiaEntity
    {
        public Guid PackageId { get; set; }

        public bool Success { get; set; }

        public Guid ProjectLinkId { get; set; }
        public string ReceiverProjectUri { get; set; }

        public ICollection<Recipient> Recipients { get; set; }
        public ICollection<RespondedRecipient> RespondedRecipients { get; set; }

        public class Recipient
        {
            public Info.User User { get; set; }
            public bool IsAcknowledgeRequired { get; set; }
            public bool IsResponseRequired { get; set; }
            public string Comment { get; set; }
        }

        public class RespondedRecipient
        {
            public Info.User User { get; set; }
            public bool IsValid { get; set; }
            public string ErrorMessage { get; set; }
        }
    
    }
}
