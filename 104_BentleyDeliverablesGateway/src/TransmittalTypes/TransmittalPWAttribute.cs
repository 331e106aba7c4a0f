/*
 * Builds a TransmittalPWAttribute, a package field template carrying a ProjectWise table and field
 * mapping and a file-system association, from several kinds of package attribute template. Each
 * source-specific CreateAttribute overload normalizes its input, copying attribute lists into
 * BTSTypes.Attribute arrays where needed, and forwards to the general overload. The general
 * overload reads the field id, table id and field name from named project attributes, copies the
 * predefined values and maps the file-system attribute type.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using BRIRIBEX.Model.Enum;
using BTSTypes;
using BTSTypes.Operation.GetIncomingPackage;
using BTSTypes.Operation.GetOutgoingPackage;

using PackageItemAttributeTemplateInfo = BTSTypes.Operation.GetIncomingPackage.PackageItemAttributeTemplateInfo;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    public class TransmittalPWAttribute : PackageFieldTemplate
    {
        public string FieldName;
        public AttributeFileAssociation FileSystemAssociation;
        /// <summary>
        /// TableId and FieldId start at -1, the same value the factory uses when the named project
        /// attribute is absent.
        /// </summary>
        public int TableId = -1;
        public int FieldId = -1;
        public TransmittalPWAttribute(Guid templateId, int sequenceNumber = -1) : base(templateId, sequenceNumber)
        {
        }

        public static TransmittalPWAttribute CreateAttribute(OutgoingPackageItemAttributeTemplate existingAttribute)
        {
            return CreateAttribute(existingAttribute.DataType, existingAttribute.Id,
                existingAttribute.Name, existingAttribute.Attributes, existingAttribute.IsValueRequired,
                existingAttribute.PredefinedValues, existingAttribute.FileSystemAttributeType, existingAttribute.SequenceNumber);
        }

        /// <summary>
        /// Converts the incoming attribute entries into BTSTypes.Attribute and always passes
        /// FileSystemAttributeType.None.
        /// </summary>
        public static TransmittalPWAttribute CreateAttribute(PackageItemAttributeTemplateInfo existingAttribute)
        {
            var attrs = existingAttribute.Attributes.Select(a => new BTSTypes.Attribute()
            {
                Name = a.Name,
                Value = a.Value,
                DataType = a.DataType
            }).ToArray();
            return CreateAttribute(existingAttribute.DataType, existingAttribute.Id,
                existingAttribute.Name, attrs, existingAttribute.IsValueRequired,
                existingAttribute.PredefinedValues, FileSystemAttributeType.None, existingAttribute.SequenceNumber);
        }

        public static TransmittalPWAttribute CreateAttribute(BTSTypes.Operation.GetDraft.PackageItemAttributeTemplateInfo existingAttribute)
        {
            var attrs = existingAttribute.Attributes.Select(a => new BTSTypes.Attribute()
            {
                Name = a.Name,
                Value = a.Value,
                DataType = a.DataType
            }).ToArray();

            // correct hacks in the converter:
            if (existingAttribute.FileSystemAttributeType == FileSystemAttributeType.None)
            {
                // When the draft template says None, a "FileSystemAttribute" project attribute, if
                // present, supplies the type instead; the value is written back into
                // existingAttribute, so the caller's object changes.
                int ft = PWPackageBase.GetIntProjectAttribute(attrs, "FileSystemAttribute", -1);
                // -1 is the default returned when the attribute is missing.
                if (-1 != ft)
                    existingAttribute.FileSystemAttributeType = (FileSystemAttributeType)ft;
            }

            return CreateAttribute(existingAttribute.DataType, existingAttribute.Id,
                existingAttribute.Name, attrs, existingAttribute.IsValueRequired,
                existingAttribute.PredefinedValues, existingAttribute.FileSystemAttributeType, existingAttribute.SequenceNumber);
        }

        public static TransmittalPWAttribute CreateAttribute(BTSTypes.ItemTemplate existingAttribute)
        {
            // No sequence number is passed here, so the default -1 applies.
            return CreateAttribute(existingAttribute.DataType, existingAttribute.Id,
                                   existingAttribute.Name, existingAttribute.Attributes, existingAttribute.IsValueRequired,
                                   existingAttribute.PredefinedValues, existingAttribute.FileSystemAttributeType);
        }

        public static TransmittalPWAttribute CreateAttribute(
            AttributeDataType dataType, Guid id, string name, IEnumerable<BTSTypes.Attribute> attributes,
            bool isValueRequired, ICollection<BTSTypes.PredefinedValue> valueList, FileSystemAttributeType fileSystemAttributeType,
            int sequenceNumber = -1)
        {
            BTSTypes.Attribute[] attrs = null;
            if (attributes != null)
            {
                // An array argument is used as it is; any other sequence is copied once so the
                // three lookups below don't enumerate it again. A null argument is passed on as
                // null.
                attrs = attributes as BTSTypes.Attribute[] ?? attributes.ToArray();
            }

            PWRFIAttributeRole role;
            // FieldId and TableId fall back to -1 and FieldName to null when the named project
            // attributes are absent.
            var result = new TransmittalPWAttribute(id, sequenceNumber)
            {
                DataType = PWTransmittalViewData.Convert(dataType, out role),
                FieldId = PWPackageBase.GetIntProjectAttribute(attrs, "TransmittalPWAttribute.FieldId", -1),
                TableId = PWPackageBase.GetIntProjectAttribute(attrs, "TransmittalPWAttribute.TableId", -1),
                FieldName = PWPackageBase.GetStringProjectAttribute(attrs, "TransmittalPWAttribute.FieldName", null),
                IsRequired = isValueRequired,
                Name = name
            };
            // ValueList stays unset when no predefined values are given.
            if (valueList != null)
                result.ValueList = valueList.Select(v => new ValueListEntry{Value = v.Value, Description = v.Description}).ToList();

            // FileSize also overrides the converted DataType with IntegerSizeInBytes; any value
            // other than the four handled ones throws.
            switch(fileSystemAttributeType)
            {
                case FileSystemAttributeType.FileName:
                    result.FileSystemAssociation = AttributeFileAssociation.FileName;
                    break;
                case FileSystemAttributeType.FileSize:
                    result.FileSystemAssociation = AttributeFileAssociation.FileSize;
                    // Hack so that PW view will show column as a numerical
                    result.DataType = PWViewColumnDataType.IntegerSizeInBytes;
                    break;
                case FileSystemAttributeType.UploadTime:
                    result.FileSystemAssociation = AttributeFileAssociation.UploadTime;
                    break;
                case FileSystemAttributeType.None:
                    result.FileSystemAssociation = AttributeFileAssociation.None;
                    break;
                default:
                    throw new Exception(Deliverables.Gateway.Properties.Resources.PWTransmittal_CreatePWAttribute_Unknown_file_system_attribute);
            }

            return result;
        }
    }
}
