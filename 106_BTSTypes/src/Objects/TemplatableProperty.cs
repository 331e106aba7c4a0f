/*
 * Models a property value alongside the template that describes it: data type, sequence number,
 * required and multi-value flags, file system attribute type, predefined values and attributes.
 */
using BRIRIBEX.Model.Enum;
using System;
using System.Collections.Generic;

namespace BTSTypes.Objects
{
    public class TemplatableProperty
    {
        public string Value { get; set; }
        public PropertyTemplate Template { get; set; }
    }

    public class PropertyTemplate
    {
        public Guid? Id { get; set; }
        public string Name { get; set; }
        public AttributeDataType DataType { get; set; }
        public int SequenceNumber { get; set; }
        public bool IsValueRequired { get; set; }
        public bool IsMultiValue { get; set; }
        public FileSystemAttributeType FileSystemAttributeType { get; set; }
        public ICollection<PredefinedValue> PredefinedValues { get; set; }
        public ICollection<Attribute> Attributes { get; set; }

        /// <summary>
        /// Only PredefinedValues starts as an empty list, so callers can add to it at once.
        /// Attributes stays null until assigned and must be checked before use.
        /// </summary>
        public PropertyTemplate()
        {
            PredefinedValues = new List<PredefinedValue>();
        }
    }
}
