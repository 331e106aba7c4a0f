/*
 * Describes a transmittal package as it arrives at a receiving project: its identity, name and
 * code, accepted purpose, cover letter and package files, due dates with reminder counts, the link
 * back to the sending package, and attribute values. ReceiveTransmittal carries one of these as
 * its Package, and this class reuses ReceiveTransmittal's nested File type for its two file
 * fields.
 */
using System;
using System.Collections.Generic;

namespace BRIRIBEX.Audit
{
    public class IncomingTransmittal
    {
        /// <summary>
        /// Starts Attributes as an empty list so callers can add values without a null check;
        /// reference properties such as IssuedBy and the two files start null.
        /// </summary>
        public IncomingTransmittal()
        {
            Attributes = new List<PackageAttribute>();
        }
        public Guid Id { get; set; }
        public Guid ProjectId { get; set; }
        public Model.Enum.PackageType Type { get; set; }
        public string Name { get; set; }
        public string Code { get; set; }
        public string Comment { get; set; }
        public string ClassificationLabel { get; set; }
        public Guid PurposeId { get; set; }//accepted purpose id
        public string PurposeName { get; set; }//accepted purpose name
        public ReceiveTransmittal.File CoverLetterFile { get; set; }
        public ReceiveTransmittal.File PackageFile { get; set; }

        public Info.User IssuedBy { get; set; }
        public DateTime? AcknowledgeDueDate { get; set; }
        public int? AcknowledgeDueReminderDaysCount { get; set; }
        public DateTime? ResponseDueDate { get; set; }
        public int? ResponseDueReminderDaysCount { get; set; }
        public Guid? PackageItemAttributeTemplatesSetId { get; set; }

        public Guid OutgoingPackageId { get; set; }
        public Guid ProjectLinkId { get; set; }

        public ICollection<PackageAttribute> Attributes { get; set; } //actual values of the attributes
        /// <summary>
        /// Marked obsolete, so any code that uses it gets a compiler warning; when it is null,
        /// Newtonsoft leaves it out of the serialized JSON.
        /// </summary>
        [Obsolete]
        [Newtonsoft.Json.JsonPropertyAttribute(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string IssuedByInfo { get; set; }

        /// <summary>
        /// One attribute as a name and a string value; DataType tells a reader how to parse Value.
        /// </summary>
        public class PackageAttribute
        {
            public Model.Enum.AttributeDataType DataType { get; set; }
            public string Name { get; set; }
            public string Value { get; set; } // for DateTime and Date transfer it as ISO string
        }
    }
}
