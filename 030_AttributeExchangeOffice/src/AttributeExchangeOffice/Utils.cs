/*
 * Holds shared data types for the attribute iterators. It has lists of Office Open XML MIME types
 * grouped by application, and two plain records describing a document attribute.
 * ExcelDefinitionIterator fills a list of DocumentAttributeDefinition entries. ExcelValueIterator
 * fills a list of DocumentAttributeValue entries as its snapshot and overwrites Value after a
 * successful SetValue.
 */
using System;
using System.IO.Packaging;
using AttributeExchangeOffice;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Spreadsheet;
using DocumentFormat.OpenXml.VariantTypes;
using Interop.AttributeExchangeOffice;

namespace AttributeExchangeOffice
{
    /// <summary>
    /// Each array lists document and template content types for one application, plain and
    /// macro-enabled. WORDPROCESSING and SPREADSHEET hold four each; PRESENTATION holds nine,
    /// adding the add-in, slideshow and slide types.
    /// </summary>
    public static class MimeType
    {
        public static string[] WORDPROCESSING = { "application/vnd.openxmlformats-officedocument.wordprocessingml.document",
                                                    "application/vnd.ms-word.document.macroEnabled.12",
                                                    "application/vnd.openxmlformats-officedocument.wordprocessingml.template",
                                                    "application/vnd.ms-word.template.macroEnabled.12"};
        public static string[] SPREADSHEET = {  "application/vnd.openxmlformats-officedocument.spreadsheetml.sheet",
                                                "application/vnd.ms-excel.sheet.macroEnabled.12",
                                                "application/vnd.openxmlformats-officedocument.spreadsheetml.template",
                                                "application/vnd.ms-excel.template.macroEnabled.12"};
        public static string[] PRESENTATION = { "application/vnd.openxmlformats-officedocument.presentationml.presentation",
                                                    "application/vnd.ms-powerpoint.presentation.macroEnabled.12",
                                                    "application/vnd.openxmlformats-officedocument.presentationml.template",
                                                    "application/vnd.ms-powerpoint.template.macroEnabled.12",
                                                    "application/vnd.ms-powerpoint.addin.macroEnabled.12",
                                                    "application/vnd.openxmlformats-officedocument.presentationml.slideshow",
                                                    "application/vnd.ms-powerpoint.slideshow.macroEnabled.12",
                                                    "application/vnd.openxmlformats-officedocument.presentationml.slide",
                                                    "application/vnd.ms-powerpoint.slide.macroenabled.12"};
    }

    /// <summary>
    /// Describes one attribute without its value; the iterators only read these after construction.
    /// </summary>
    public class DocumentAttributeDefinition
    {
        /// <summary>
        /// Name of the property
        /// </summary>
        private string m_name;
        public string Name
        {
            get { return m_name; }
            set { m_name = value; }
        }

        /// <summary>
        /// The type of the parent property
        /// </summary>
        private string m_propertyType;
        /// <summary>
        /// ClassName is backed by m_propertyType. For the entries the iterators build themselves it
        /// is CustProperties or BuiltinProperties.
        /// </summary>
        public string ClassName
        {
            get { return m_propertyType; }
            set { m_propertyType = value; }
        }

        /// <summary>
        /// Attribute type
        /// </summary>
        private AttributeType m_Type;
        public AttributeType Type
        {
            get { return m_Type; }
            set { m_Type = value; }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        public DocumentAttributeDefinition(string name, string className, AttributeType type)
        {
            Name = name;
            ClassName = className;
            Type = type;
        }
    }

    /// <summary>
    /// A snapshot entry for ExcelValueIterator that also carries the value. It stays in step with
    /// the document only through that iterator's SetValue.
    /// </summary>
    public class DocumentAttributeValue
    {
        /// <summary>
        /// Name of the property
        /// </summary>
        private string m_name;
        public string Name
        {
            get { return m_name; }
            set { m_name = value; }
        }

        /// <summary>
        /// The type of the parent property
        /// </summary>
        private string m_className;
        public string ClassName
        {
            get { return m_className; }
            set { m_className = value; }
        }

        /// <summary>
        /// Attribute type
        /// </summary>
        private AttributeType m_Type;
        public AttributeType Type
        {
            get { return m_Type; }
            set { m_Type = value; }
        }

        /// <summary>
        /// Value of the property 
        /// </summary>
        private object m_value;
        /// <summary>
        /// Value is null for a custom property whose text is empty or fails to convert. After
        /// SetValue it holds the caller's object as passed, for example a string for a date written
        /// from text, not the stored form.
        /// </summary>
        public object Value
        {
            get { return m_value; }
            set { m_value = value; }
        }

        public DocumentAttributeValue(string name, string className, AttributeType type, object value)
        {
            Name = name;
            ClassName = className;
            Type = type;
            Value = value;
        }
    }
}
