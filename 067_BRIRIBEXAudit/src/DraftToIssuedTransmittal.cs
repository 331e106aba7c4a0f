/*
 * Audit payloads for issuing a draft package. DraftToIssuedPackage holds the issue date and the
 * optional acknowledge and response due dates, and the RFI variant adds nothing. The transmittal
 * variant adds its purpose, item attributes, attribute templates and allowed purpose responses.
 */
using System.Collections.Generic;

namespace BRIRIBEX.Audit
{
    public class DraftToIssuedPackage : IBtsAuditEntity
    {
        public System.Guid PackageId { get; set; }
        public System.DateTime IssuedDate { get; set; }
        public System.DateTime? AcknowledgeDueDate { get; set; }
        public System.DateTime? ResponseDueDate { get; set; }
    }
    /// <summary>
    /// Adds no members; its name alone gives the deserializer a separate entry for RFI records.
    /// </summary>
    public class DraftToIssuedRfi : DraftToIssuedPackage, IBtsAuditEntity
    {
        
    }
    public class DraftToIssuedTransmittal : DraftToIssuedPackage, IBtsAuditEntity
    {
        /// <summary>
        /// The three collections have only private setters, and nothing in the class reassigns
        /// them. Code outside the class therefore cannot replace these lists and adds to them
        /// instead.
        /// </summary>
        public DraftToIssuedTransmittal()
        {
            Attributes = new List<Attribute>();
            AttributeTemplates = new List<AttributeTemplate>();
            PurposeResponses = new List<PurposeResponse>();
        }

        public Purpose PackagePurpose { get; set; }
        public ICollection<Attribute> Attributes { get; private set; }
        public ICollection<AttributeTemplate> AttributeTemplates { get; private set; }
        public ICollection<PurposeResponse> PurposeResponses { get; private set; }

        public class AttributeTemplate
        {
            public AttributeTemplate()
            {
                // PredefinedValues starts empty, but unlike the outer lists it has a public
                // setter.
                PredefinedValues = new List<PredefinedValue>();
            }
            public System.Guid Id { get; set; }
            public string Name { get; set; }
            public Model.Enum.AttributeDataType DataType { get; set; }
            public int SequenceNumber { get; set; }
            public bool IsValueRequired { get; set; }
            public bool IsMultiValue { get; set; }
            public ICollection<PredefinedValue> PredefinedValues { get; set; }
            public Model.Enum.FileSystemAttributeType FileSystemAttributeType { get; set; }
        }

        public class PredefinedValue
        {
            public string Value { get; set; }
            public string Description { get; set; }
        }

        /// <summary>
        /// Links an item to an attribute template through TemplId, with the value held as text in
        /// Val.
        /// </summary>
        public class Attribute
        {
            public System.Guid Id { get; set; }
            public System.Guid ItemId { get; set; }
            public System.Guid TemplId { get; set; }
            public string Val { get; set; }
        }

        public class Purpose
        {
            public System.Guid Id { get; set; }
            public string Name { get; set; }
            public bool IsAcknowledgeRequired { get; set; }
            public bool IsResponseRequired { get; set; }
        }

        public class PurposeResponse
        {
            public System.Guid Id { get; set; }
            public string Name { get; set; }
            public Model.Enum.ResponseType Type { get; set; }
            public int SequenceNumber { get; set; }
        }
    }
}
