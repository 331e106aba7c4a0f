/*
 * Describes one recipient of an outgoing package. It is used inside forward records and can also
 * be looked up on its own by the deserializer.
 */
using System.Collections.Generic;
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json;

namespace BRIRIBEX.Audit
{
    public class OutgoingPackageRecipient :  IBtsAuditEntity
    {
        public System.Guid Id { get; set; }
        /// <summary>
        /// Most members carry NullValueHandling.Ignore, so nulls are left out when serialized and
        /// null JSON values are skipped when read, keeping the property's default.
        /// </summary>
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid? LinkId { get; set; }
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public System.Guid? InviteId { get; set; }
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public Info.User Recipient { get; set; }
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public BRIRIBEX.Model.Enum.ProjectParticipantRole? Role { get; set; }
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public string RoleTitle { get; set; }
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public bool? IsAckRequired { get; set; }
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public bool? IsRespRequired { get; set; }
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public string Comment { get; set; }
        /// <summary>
        /// A plain bool without the attribute, so it is always written and reads as false when
        /// missing.
        /// </summary>
        public bool FromDxm { get; set; }
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public IEnumerable<Info.User> AdvisoryRecipients { get; set; }
        [System.Obsolete]
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public string Email { get; set; }
    }
}
