/*
 * Audit record of sending an RFI package: the package id, a success flag, the target project link
 * and key, recipients with their RFI recipient type, and each recipient's outcome as a validity
 * flag and error message. Both collections start null. The obsolete Uri on each recipient gives a
 * compiler warning where it is used and is left out of the JSON when null.
 */
using System;
using System.Collections.Generic;
using BRIRIBEX.Model.Enum;

namespace BRIRIBEX.Audit
{
    public class SendRFI : ICalraLiaEntity
    {
        public Guid PackageId { get; set; }

        public bool Success { get; set; }

        public Guid ProjectLinkId { get; set; }

        public string RecieverProjectKey { get; set; }

        public ICollection<Recipient> Recipients { get; set; }
        public ICollection<RespondedRecipient> RespondedRecipients { get; set; }

        public class Recipient
        {
            public Info.User User { get; set; }
            public RFIRecipientType Type { get; set; }
            [Obsolete]
            [Newtonsoft.Json.JsonPropertyAttribute(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
            public string Uri { get; set; }
        }

        public class RespondedRecipient
        {
            public Info.User User { get; set; }
            public bool IsValid { get; set; }
            public string ErrorMessage { get; set; }
        }
    }
}
