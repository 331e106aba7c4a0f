/*
 * Holds the full state of an outgoing package while it is a draft: identity, naming,
 * confidentiality, creation and modification stamps, issue, acknowledge and response due settings,
 * file and template references, issue status, and links to a source package or matrix row.
 * Attributes and Properties are its two collections, and the constructor starts both empty.
 * OutgoingPackageRFIDraft extends it, and SaveDraft and SaveCorrespondenceDraft carry it as their
 * Package.
 */
using System;
using System.Collections.Generic;
using BRIRIBEX.Model.Enum;

namespace BRIRIBEX.Audit
{
    /// <summary>
    /// Class used for saving Outgoing package draft in storage, and also returned to EF service
    /// Its structure can differ from the OutgoingPackage
    /// </summary>
    public class OutgoingPackageDraft : ICalraLiaEntity
    {
        /// <summary>
        /// Both collections start empty, so a new draft serializes them as empty arrays rather than
        /// null.
        /// </summary>
        public OutgoingPackageDraft()
        {
            Attributes = new List<PackageAttribute>();
            Properties = new List<TemplatableProperty>();
        }
        public Guid Id { get; set; }//id of the outgoing draft package

        public Guid ProjectId { get; set; }
        public string SubtypeName { get; set; }
        public string Name { get; set; }
        public string Code { get; set; }

        public string Comment { get; set; }
        public string ClassificationLabel { get; set; }
        public bool IsConfidential { get; set; }
        public DateTime CreatedDate { get; set; }
        public DateTime LastModifiedDate { get; set; }
        public Guid LastModifiedById { get; set; }//organization Id
        public Guid CreatedById { get; set; }//organization Id
        public DateTime? IssueDueDate { get; set; }          
        public int? IssueDueReminderDaysCount { get; set; } 
     
        public DateTime? AcknowledgeDueDate { get; set; }
        /// <summary>
        /// Both the fixed date above and this day count are nullable, so a draft can carry either,
        /// both or neither; nothing in this class enforces a choice.
        /// </summary>
        public int? AcknowledgeDueDaysAfterIssue { get; set; }
        public ActiveDueDateType? AcknowledgeDueActiveType { get; set; } // Workdate or NonWorkdate
        public int? AcknowledgeDueReminderDaysCount { get; set; }
      
        public DateTime? ResponseDueDate { get; set; }
        public int? ResponseDueDaysAfterIssue { get; set; }
        public ActiveDueDateType? ResponseDueActiveType { get; set; } // Workdate or NonWorkdate
        public int? ResponseDueReminderDaysCount { get; set; }

        public Guid? FileId { get; set; }
        public Guid? ResponsesFileId { get; set; }
        public Guid? CoverLetterFileId { get; set; }
        public Guid? CoverLetterTemplateId { get; set; }
        public string CoverLetterTemplateFileName { get; set; }
        /// <summary>
        /// A public field rather than a property, like the name field below; Newtonsoft's default
        /// settings still serialize public fields.
        /// </summary>
        public Guid? PackagePurposeTemplateGuid;
        public string PackagePurposeTemplateName;
        public IssueStatus IssueStatus { get; set; }
        public string RecallReason { get; set; }
        public PackageType Type { get; set; }

        public Guid? PackageItemAttributeTemplatesSetId { get; set; }
        public bool IsResponseRequired { get; set; }
        public bool IsAcknowledgeRequired { get; set; }

        public Guid? DxmRowId { get; set; }
        public string DxmRowName { get; set; }
        public Guid? DxMatrixId { get; set; }
        public string DxMatrixFileName { get; set; }
        public Guid? ForwardedFromPackageId { get; set; }

        public ICollection<PackageAttribute> Attributes { get; set; }
        public ICollection<TemplatableProperty> Properties { get; set; }

        public class PackageAttribute
        {
            public AttributeDataType DataType { get; set; }
            public string Name { get; set; }
            public string Value { get; set; }
        }

        /// <summary>
        /// A property value paired with the template that defines it; Template starts null because
        /// nothing here creates it.
        /// </summary>
        public class TemplatableProperty
        {
            public string Value { get; set; }

            public PropertyTemplate Template { get; set; }

            /// <summary>
            /// Data type and flags for a templated value; nothing in this class checks Value
            /// against them.
            /// </summary>
            public class PropertyTemplate
            {
                public AttributeDataType DataType { get; set; }
                public bool IsValueRequired { get; set; }
                public bool IsMultiValue { get; set; }

                public string Name { get; set; }

                public int SequenceNumber { get; set; }
            }
        }
    }
}
