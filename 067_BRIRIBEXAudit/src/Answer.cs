/*
 * Records an answer to a question as an audit entry: its text, type, dates and iteration. It also
 * holds lists of attached files and filled template properties, each list a nested type local to
 * this class.
 */
namespace BRIRIBEX.Audit
{
    public class Answer :  IBtsAuditEntity
    {
        /// <summary>
        /// Starts both lists empty so a new answer never exposes null collections; a setter can
        /// still replace them, including with null.
        /// </summary>
        public Answer()
        {
            Attachments = new System.Collections.Generic.List<Attachment>();
            TemplatableProperties = new System.Collections.Generic.List<TemplatableProperty>();
        }

        public System.Guid AnswerId { get; set; }

        public string AnswerText { get; set; }

        public Model.Enum.PackageQuestionAnswerType AnswerType { get; set; }

        public System.DateTime AnswerDate { get; set; }

        public System.DateTime DueDate { get; set; }

        public int Iteration { get; set; }

        public System.Collections.Generic.ICollection<Attachment> Attachments { get; set; }
        public System.Collections.Generic.ICollection<TemplatableProperty> TemplatableProperties { get; set; }

        public System.Guid QuestionId { get; set; }

        /// <summary>
        /// A value paired with the template that gives its data type, required and multi-value
        /// flags, name and sequence position.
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
