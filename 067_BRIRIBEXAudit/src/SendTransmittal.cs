/*
 * Audit record of sending a package, holding the project link, the receiving project key, a
 * success flag, the intended recipients with their acknowledgement and response flags, and the
 * recipients who responded, each with a validity flag and error message.
 */
using BRIRIBEX.Audit.Info;
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;

namespace BRIRIBEX.Audit
{
    public class SendTransmittal : ICalraLiaEntity
    {
        public Guid PackageId { get; set; }
        public bool Success { get; set; }
        public Guid ProjectLinkId { get; set; }
        public string RecieverProjectKey { get; set; }
        /// <summary>
        /// The class never creates either collection, so both stay null until a caller assigns
        /// them.
        /// </summary>
        public ICollection<Recipient> Recipients { get; set; }
        public ICollection<RespondedRecipient> RespondedRecipients { get; set; }
        public class Recipient
        {
            public User User { get; set; }
            public bool IsAcknowledgeRequired { get; set; }
            public bool IsResponseRequired { get; set; }
            public string Comment { get; set; }
            [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
            [Obsolete]
            public string RecipientEmail { get; set; }
        }
        public class RespondedRecipient
        {
            public User User { get; set; }
            public bool IsValid { get; set; }
            public string ErrorMessage { get; set; }
        }
    }
}
