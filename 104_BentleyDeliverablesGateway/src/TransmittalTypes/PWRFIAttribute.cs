/*
 * Defines custom attribute data in two layers. PWRFIAttributeTemplate adds an attribute's
 * definition to PackageFieldTemplate: id, indent, multi-value flag, role, filter, default and
 * error text. PWRFIAttribute extends it with the string values and a modified flag. Every
 * constructor forwards the template id and sequence number to the base. ValuesWithError pairs a
 * value list with an error message.
 */
using System;
using BRIRIBEX.Model.Enum;

namespace Bentley.Deliverables.Gateway.TransmittalTypes {
    public class PWRFIAttributeTemplate : PackageFieldTemplate {
        public System.Guid Id;

        public byte Indent;
        public bool IsMultiValue;
        public PWRFIAttributeRole Role;
        public string JustificationFilter;
        public string DefaultValue;
        public string Error;
        
        /// <summary>
        /// The four standard sequences fall in the negative band -50..-1, spaced by 8:
        /// classification is -50 + 10 = -40, priority -32, found by -24, date found -16.
        /// </summary>
        internal const int RESERVED_FOR_STANDARD_PROPERTIES = 50;
        internal const int SEQUENCE_CLASSIFICATION = -RESERVED_FOR_STANDARD_PROPERTIES + 10;
        internal const int SEQUENCE_PRIORITY = -RESERVED_FOR_STANDARD_PROPERTIES + 18;
        internal const int SEQUENCE_FOUND_BY = -RESERVED_FOR_STANDARD_PROPERTIES + 26;
        internal const int SEQUENCE_DATE_FOUND = -RESERVED_FOR_STANDARD_PROPERTIES + 34;
        
        public PWRFIAttributeTemplate(System.Guid? templateId, int? sequenceNo) : base(templateId, sequenceNo) { }
        /// <summary>
        /// The label is stored as Name; DataType and IsRequired are members of the base template.
        /// </summary>
        public PWRFIAttributeTemplate(System.Guid id, string label, PWViewColumnDataType dataType,
            System.Guid? templateId = null, bool isRequired = false, bool isMultiValue = false, 
            int? sequenceNo = null) : base(templateId, sequenceNo) {
            this.DataType = dataType;
            this.Name = label;
            this.Id = id;
            IsMultiValue = isMultiValue;
            IsRequired = isRequired;
        }
    }

    public class PWRFIAttribute : PWRFIAttributeTemplate {
        public string[] Values;
        public bool IsModified;

        /// <summary>
        /// Leaving out sequenceNo here passes -1 to the base, whereas the labelled constructors
        /// default it to null.
        /// </summary>
        public PWRFIAttribute(System.Guid? templateId, int? sequenceNo = -1) : base(templateId, sequenceNo) { }
        public PWRFIAttribute(System.Guid id, string label, string[] values, PWViewColumnDataType dataType,
            System.Guid? templateId = null, bool isRequired = false, bool isMultiValue = false, int? sequenceNo = null)
            : base(id, label, dataType, templateId, isRequired, isMultiValue, sequenceNo) {
            Values = values;
        }

        /// <summary>
        /// A null or empty value gives null Values, not an array holding one empty string; the
        /// attribute is String-typed, optional and single-valued.
        /// </summary>
        public PWRFIAttribute(System.Guid id, string label, string value) 
            : this(id, label, string.IsNullOrEmpty(value) ? null : new [] {value}, PWViewColumnDataType.String, null, false, 
                false, null) {
        }
    }

    public class ValuesWithError {
        public System.Collections.Generic.IList<ValueListEntry> ValueList;
        public string Error;
    }
}
