/*
 * Defines an incoming package as data: issue and recall dates and parties, reminder day counts,
 * archive, confidentiality and version flags, and relations to a project, recipients, folders,
 * items, possible responses, two files, attributes and recipient stats, each relation tagged with
 * a RelatedClass attribute. Item attribute templates and their nested attributes map to one- or
 * two-letter JSON keys through Newtonsoft.Json. IssuedByInfo and RecalledByInfo each pair a raw
 * string with a parsed ExternalRecipientInfo. Setting the string parses it. Reading returns the
 * parsed object's Email, or the stored string when the parsed object is null.
 */
using System;
using System.Collections.Generic;
using BRIRIBEX.Model.Enum;
using BTSTypes.Objects;
using Newtonsoft.Json;
using WSGSharp;

namespace BTSTypes
{
    /// <summary>
    /// One attribute that package items can carry: its sequence number, name, data type, whether a
    /// value is required, a file system attribute type, allowed predefined values and nested
    /// attributes.
    /// </summary>
    public class IncomingPackageItemAttributeTemplate
    {
        [JsonProperty("s")]
        public int SequenceNumber { get; set; }

        [JsonProperty("n")]
        public string Name { get; set; }

        [JsonProperty("d")]
        public AttributeDataType DataType { get; set; }

        [JsonProperty("r")]
        public bool IsValueRequired { get; set; }

        [JsonProperty("fs")]
        public FileSystemAttributeType FileSystemAttributeType { get; set; }
        
        [JsonProperty("pv")]
        public ICollection<PredefinedValue> PredefinedValues { get; set; }
        
        [JsonProperty("as")]
        public IncomingPackageItemAttributeTemplateAttribute[] Attributes { get; set; }

        /// <summary>
        /// The constructor sets PredefinedValues to an empty list, so it is non-null even when the
        /// JSON has no pv key.
        /// </summary>
        public IncomingPackageItemAttributeTemplate ()
        {
            PredefinedValues = new List<PredefinedValue>();
        }
    }
    
    /// <summary>
    /// Overrides Name, DataType and Value from the base Attribute only to attach the short JSON
    /// keys n, d and v.
    /// </summary>
    public class IncomingPackageItemAttributeTemplateAttribute : Attribute
    {
        [JsonProperty("n")]
        public override string Name { get; set; }

        [JsonProperty("d")]
        public override AttributeDataType DataType { get; set; }

        [JsonProperty("v")]
        public override string Value { get; set; }
    }

    public class IncomingPackage : Package
    {
        public DateTime IssuedDate;
        public DateTime? RecalledDate;
        /// <summary>
        /// Both due dates are nullable here, while IncomingPackageHead declares them as plain
        /// DateTime.
        /// </summary>
        public DateTime? AcknowledgeDueDate;
        public DateTime? ResponseDueDate;
        public ExternalRecipientInfo IssuedBy;
        public ExternalRecipientInfo RecalledBy;
        public string PurposeName;

        public int? AcknowledgeDueReminderDaysCount { get; set; }
        public int? ResponseDueReminderDaysCount { get; set; }

        public string RecallReason { get; set; }

        /// <summary>
        /// Holds the raw issuer string as last set. The getter returns it only while IssuedBy is
        /// null.
        /// </summary>
        private string m_issuedByInfo;
        public string IssuedByInfo
        {
            get { return IssuedBy == null ? m_issuedByInfo : IssuedBy.Email; }
            // Setting the string also replaces IssuedBy with the parsed result. If IssuedBy is
            // later assigned directly, the getter returns its Email instead of this string.
            set
            {
                m_issuedByInfo = value;
                IssuedBy = ExternalRecipientInfo.GetObject(m_issuedByInfo);
            }
        }

        private string m_recalledByInfo;
        /// <summary>
        /// Follows the same rule as IssuedByInfo: the setter parses into RecalledBy, and the getter
        /// prefers RecalledBy.Email over the stored string.
        /// </summary>
        public string RecalledByInfo
        {
            get { return RecalledBy == null ? m_recalledByInfo : RecalledBy.Email; }
            set
            {
                m_recalledByInfo = value;
                RecalledBy = ExternalRecipientInfo.GetObject(m_recalledByInfo);
            }
        }

        public bool IsArchived { get; set; }

        public bool IsConfidential { get; set; }

        public int PackageVersion { get; set; }

        [RelatedClass("Proj_IPs", "Proj", Direction.One)]
        public Project Project { get; set; }

        [RelatedClass("IP_IPRecps", "IPRecip", Direction.Many)]
        public IncomingPackageRecipient[] Recipients { get; set;}

        public IncomingPackageItemAttributeTemplate[] ItemAttributeTemplates { get; set; }

        [RelatedClass("IP_IPFlds", "IPFld", Direction.Many)]
        public IncomingPackageFolder[] Folders { get; set; }

        [RelatedClass("IP_IPItems", "IPItem", Direction.Many)]
        public IncomingPackageItem[] Items {get; set; }

        [RelatedClass("IP_IPResps", "IPResp", Direction.Many)]
        public IncomingPackagePossibleItemResponse[] PossibleResponses { get; set;}

        [RelatedClass("File_IP", "File", Direction.One)]
        public IncomingPackageFile File { get; set; }

        [RelatedClass("File_IP_CovLet", "File", Direction.One)]
        public IncomingPackageCoverLetterFile CoverLetterFile { get; set; }

        [RelatedClass("IP_Attrs", "Attr", Direction.Many)]
        public IncomingPackageAttribute[] Attributes { get; set; }

        [RelatedClass("IP_IPRecipStats", "IPRecipStats", Direction.Many)]
        public IncomingPackageRecipientsStats Stats { get; set; }
    }
}
