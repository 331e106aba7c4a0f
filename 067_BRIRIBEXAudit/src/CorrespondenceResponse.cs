/*
 * Records a response to a correspondence package: its id, comment, response time, attached files
 * and filled template properties. Its nested types match those in Answer but are declared
 * separately.
 */
namespace BRIRIBEX.Audit
{
    public class CorrespondenceResponse : IBtsAuditEntity
    {
        /// <summary>
        /// Both lists begin empty so a fresh instance never has null collections, though a setter
        /// can still assign null.
        /// </summary>
        public CorrespondenceResponse()
        {
            Attachments = new System.Collections.Generic.List<Attachment>();
            TemplatableProperties = new System.Collections.Generic.List<TemplatableProperty>();
        }

        public System.Guid ResponseId { get; set; }

        public string Comment { get; set; }

        public System.DateTime RespondedDate { get; set; }

        public System.Collections.Generic.ICollection<Attachment> Attachments { get; set; }
        public System.Collections.Generic.ICollection<TemplatableProperty> TemplatableProperties { get; set; }

        /// <summary>
        /// Each value travels with its template's data type, required and multi-value flags, name
        /// and order.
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
