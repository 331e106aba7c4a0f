/*
 * Records an incoming correspondence package as received: its header, issuer, due dates and
 * reminder counts, and the ids of the outgoing package and project link. It also holds lists of
 * attachments, attributes, recipients and templatable properties, each a nested type of
 * ReceiveCorrespondence. IncomingRfi, declared here, derives from IncomingTransmittal and adds no
 * members.
 */
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json;
using System.Collections.Generic;

namespace BRIRIBEX.Audit
{
    //Same as IncomingTransmittal
    public class IncomingRfi : IncomingTransmittal
    {
    }

    public class ReceiveCorrespondence : IBtsAuditEntity
    {
        /// <summary>
        /// All four lists start empty. Recipients has no setter, so this list is the only one it
        /// can hold, and any filling, including by Json.NET, must add to this instance.
        /// </summary>
        public ReceiveCorrespondence()
        {
            Attachments = new List<Attachment>();
            Attributes = new List<PackageAttribute>();
            Recipients = new List<Recipient>();
            TemplatableProperties = new List<TemplatableProperty>();
        }

        public System.Guid Id { get; set; }

        public System.Guid ProjectId { get; set; }

        public string SubtypeName { get; set; }

        public PackageType Type { get; set; }

        public string Name { get; set; }

        public string Code { get; set; }

        public string Comment { get; set; }

        public string ClassificationLabel { get; set; }

        public Info.User IssuedBy { get; set; }

        public System.DateTime? AcknowledgeDueDate { get; set; }

        public int? AcknowledgeDueReminderDaysCount { get; set; }

        public System.DateTime? ResponseDueDate { get; set; }

        public int? ResponseDueReminderDaysCount { get; set; }

        public System.Guid OutgoingPackageId { get; set; }

        public System.Guid ProjectLinkId { get; set; }

        public ICollection<Attachment> Attachments { get; set; }

        public ICollection<PackageAttribute> Attributes { get; set; }

        public ICollection<Recipient> Recipients { get; }

        public ICollection<TemplatableProperty> TemplatableProperties { get; set; }

        /// <summary>
        /// A recipient as seen on the receiving side, with both its own id and a project
        /// participant id; the optional flags and comment drop out of the JSON when null.
        /// </summary>
        public class Recipient
        {
            public System.Guid Id { get; set; }
            public System.Guid ProjectParticipantId { get; set; }
            public Info.User User { get; set; }

            [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
            public ProjectParticipantRole? Role { get; set; }

            [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
            public bool? IsAckRequired { get; set; }

            [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
            public bool? IsRespRequired { get; set; }

            [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
            public string Comment { get; set; }
        }

        /// <summary>
        /// Unlike the transmittal attributes, this stores the name, data type and text value
        /// directly instead of a template id.
        /// </summary>
        public class PackageAttribute
        {
            public AttributeDataType DataType { get; set; }
            public string Name { get; set; }
            public string Value { get; set; }
        }

        /// <summary>
        /// Same shape as the TemplatableProperty types in Answer and CorrespondenceResponse but a
        /// distinct type, so values cannot be assigned across without conversion.
        /// </summary>
        public class TemplatableProperty
        {
            public string Value { get; set; }
            public PropertyTemplate Template { get; set; }

            public class PropertyTemplate
            {
                public BRIRIBEX.Model.Enum.AttributeDataType DataType { get; set; }
                public bool IsValueRequired { get; set; }
                public bool IsMultiValue { get; set; }
                public string Name { get; set; }
                public int SequenceNumber { get; set; }
            }
        }

        public class Attachment
        {
            public System.Guid Id { get; set; }
            public System.Guid FileId { get; set; }
            public string Name { get; set; }
        }
    }
}
