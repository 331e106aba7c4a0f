/*
 * Describes one attribute field: table and field ids that default to -1, a template, names, a data
 * type and a file association.
 */
using System;

namespace TransmittalTypes
{
    public class TransmittalPWAttribute
    {
        public int TableId = -1;
        public int FieldId = -1;
        public Guid TemplateId;
        public string Name;
        public string FieldName;
        public PWViewColumnDataType DataType;
        public AttributeFileAsociation FileSystemAssociation;
    }
}
