/*
 * Converts the document properties of Office Open XML packages to and from the attribute-exchange
 * model. Custom properties are typed by the name of their value element and mapped to
 * AttributeType or to the SDK's PropertyType. The 16 built-in core properties are listed, read and
 * written under the class name BuiltinProperties, and the three methods that handle them use the
 * same names. IsValidXmlString tests whether text holds only characters allowed in XML.
 * IsDocumentMarkedAsFinal searches attribute values that have already been read and keeps its
 * result in the shared static _isFinal.
 */
using DocumentFormat.OpenXml.CustomProperties;
using DocumentFormat.OpenXml.Packaging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Interop.AttributeExchangeOffice;

namespace AttributeExchangeOffice
{
    public static class Utils
    {
        /// <summary>
        /// IsDocumentMarkedAsFinal sets this back to null at the start of each call with a non-null
        /// list, so it only ever holds the result of the latest such call.
        /// </summary>
        private static bool? _isFinal;

        /// <summary>
        /// Chooses by the local name of the property's last child, which is the variant element
        /// holding the value: &lt;vt:i4&gt;42&lt;/vt:i4&gt; gives AttributeTypeInt. Names are
        /// compared ordinally and case-sensitively, and any other element falls back to string. The
        /// property needs a child element, because LastChild is dereferenced.
        /// </summary>
        public static AttributeType GetAttributeType(CustomDocumentProperty property)
        {
            if (property.LastChild.LocalName.Equals("lpwstr"))
                return AttributeType.AttributeTypeString;

            if (property.LastChild.LocalName.Equals("filetime"))
                return AttributeType.AttributeTypeDate;

            if (property.LastChild.LocalName.Equals("i4"))
                return AttributeType.AttributeTypeInt;

            if (property.LastChild.LocalName.Equals("r8"))
                return AttributeType.AttributeTypeDouble;

            if (property.LastChild.LocalName.Equals("bool"))
                return AttributeType.AttributeTypeBoolean;

            return AttributeType.AttributeTypeString;
        }

        /// <summary>
        /// Uses the same five element names, in the same order, as GetAttributeType but yields the
        /// SDK's PropertyType, with Text as the fallback; keep the two in step so both views of a
        /// property agree.
        /// </summary>
        public static PropertyType GetPropertyType(CustomDocumentProperty property)
        {
            if (property.LastChild.LocalName.Equals("lpwstr"))
                return PropertyType.Text;

            if (property.LastChild.LocalName.Equals("filetime"))
                return PropertyType.DateTime;

            if (property.LastChild.LocalName.Equals("i4"))
                return PropertyType.NumberInteger;

            if (property.LastChild.LocalName.Equals("r8"))
                return PropertyType.NumberDouble;

            if (property.LastChild.LocalName.Equals("bool"))
                return PropertyType.YesNo;

            return PropertyType.Text;
        }

        /// <summary>
        /// Narrows the host's types onto five PropertyType values: Float and Double both become
        /// NumberDouble, and Int and Long both become NumberInteger. Any other type becomes Text.
        /// </summary>
        public static PropertyType GetPropertyTypeByAttributeType(AttributeType attribType)
        {
            switch (attribType)
            {
                case AttributeType.AttributeTypeBoolean:
                    return PropertyType.YesNo;
                case AttributeType.AttributeTypeDate:
                    return PropertyType.DateTime;
                case AttributeType.AttributeTypeFloat:
                case AttributeType.AttributeTypeDouble:
                    return PropertyType.NumberDouble;
                case AttributeType.AttributeTypeInt:
                case AttributeType.AttributeTypeLong:
                    return PropertyType.NumberInteger;
                case AttributeType.AttributeTypeString:
                    return PropertyType.Text;
                default:
                    return PropertyType.Text;
            }
        }

        /// <summary>
        /// Builds a new list on each call. The 16 names and types must match
        /// GetBuiltInPropertyValues entry for entry and the names SetBuiltInPropertyValue accepts;
        /// Created, LastPrinted and Modified are the only dates.
        /// </summary>
        public static List<DocumentAttributeDefinition> GetBuiltInPropertyDefinitions()
        {
            var attributeDefinitons = new List<DocumentAttributeDefinition>()
            {
                new DocumentAttributeDefinition("Category", "BuiltinProperties", AttributeType.AttributeTypeString),
                new DocumentAttributeDefinition("ContentStatus", "BuiltinProperties", AttributeType.AttributeTypeString),
                new DocumentAttributeDefinition("ContentType", "BuiltinProperties", AttributeType.AttributeTypeString),
                new DocumentAttributeDefinition("Created", "BuiltinProperties", AttributeType.AttributeTypeDate),
                new DocumentAttributeDefinition("Author", "BuiltinProperties", AttributeType.AttributeTypeString),
                new DocumentAttributeDefinition("Comments", "BuiltinProperties", AttributeType.AttributeTypeString),
                new DocumentAttributeDefinition("Identifier", "BuiltinProperties", AttributeType.AttributeTypeString),
                new DocumentAttributeDefinition("Keywords", "BuiltinProperties", AttributeType.AttributeTypeString),
                new DocumentAttributeDefinition("Language", "BuiltinProperties", AttributeType.AttributeTypeString),
                new DocumentAttributeDefinition("LastModifiedBy", "BuiltinProperties", AttributeType.AttributeTypeString),
                new DocumentAttributeDefinition("LastPrinted", "BuiltinProperties", AttributeType.AttributeTypeDate),
                new DocumentAttributeDefinition("Modified", "BuiltinProperties", AttributeType.AttributeTypeDate),
                new DocumentAttributeDefinition("Revision", "BuiltinProperties", AttributeType.AttributeTypeString),
                new DocumentAttributeDefinition("Subject", "BuiltinProperties", AttributeType.AttributeTypeString),
                new DocumentAttributeDefinition("Title", "BuiltinProperties", AttributeType.AttributeTypeString),
                new DocumentAttributeDefinition("Version", "BuiltinProperties", AttributeType.AttributeTypeString)
            };

            return attributeDefinitons;
        }

        /// <summary>
        /// Reads each value from the package's core properties, in the same order as the
        /// definitions. Author comes from Creator and Comments from Description. Properties the
        /// package leaves unset can arrive as null values.
        /// </summary>
        public static List<DocumentAttributeValue> GetBuiltInPropertyValues(OpenXmlPackage document)
        {
            var attributes = new List<DocumentAttributeValue>()
            {
                new DocumentAttributeValue("Category", "BuiltinProperties", AttributeType.AttributeTypeString, document.PackageProperties.Category),
                new DocumentAttributeValue("ContentStatus", "BuiltinProperties", AttributeType.AttributeTypeString, document.PackageProperties.ContentStatus),
                new DocumentAttributeValue("ContentType", "BuiltinProperties", AttributeType.AttributeTypeString, document.PackageProperties.ContentType),
                new DocumentAttributeValue("Created", "BuiltinProperties", AttributeType.AttributeTypeDate, document.PackageProperties.Created),
                new DocumentAttributeValue("Author", "BuiltinProperties", AttributeType.AttributeTypeString, document.PackageProperties.Creator),
                new DocumentAttributeValue("Comments", "BuiltinProperties", AttributeType.AttributeTypeString, document.PackageProperties.Description),
                new DocumentAttributeValue("Identifier", "BuiltinProperties", AttributeType.AttributeTypeString, document.PackageProperties.Identifier),
                new DocumentAttributeValue("Keywords", "BuiltinProperties", AttributeType.AttributeTypeString, document.PackageProperties.Keywords),
                new DocumentAttributeValue("Language", "BuiltinProperties", AttributeType.AttributeTypeString, document.PackageProperties.Language),
                new DocumentAttributeValue("LastModifiedBy", "BuiltinProperties", AttributeType.AttributeTypeString, document.PackageProperties.LastModifiedBy),
                new DocumentAttributeValue("LastPrinted", "BuiltinProperties", AttributeType.AttributeTypeDate, document.PackageProperties.LastPrinted),
                new DocumentAttributeValue("Modified", "BuiltinProperties", AttributeType.AttributeTypeDate, document.PackageProperties.Modified),
                new DocumentAttributeValue("Revision", "BuiltinProperties", AttributeType.AttributeTypeString, document.PackageProperties.Revision),
                new DocumentAttributeValue("Subject", "BuiltinProperties", AttributeType.AttributeTypeString, document.PackageProperties.Subject),
                new DocumentAttributeValue("Title", "BuiltinProperties", AttributeType.AttributeTypeString, document.PackageProperties.Title),
                new DocumentAttributeValue("Version", "BuiltinProperties", AttributeType.AttributeTypeString, document.PackageProperties.Version),
            };

            return attributes;
        }

        /// <summary>
        /// Matches name ordinally and case-sensitively against the 16 built-in names. It writes the
        /// value as text, or as a parsed date for Created, LastPrinted and Modified. Any other
        /// name, such as "author", gives false and leaves the document unchanged. attribValue must
        /// not be null, because every branch calls ToString on it.
        /// </summary>
        public static bool SetBuiltInPropertyValue(OpenXmlPackage document, string name, Object attribValue)
        {
            if (name.Equals("Category"))
            {
                document.PackageProperties.Category = attribValue.ToString();
            }
            else if (name.Equals("ContentStatus"))
            {
                document.PackageProperties.ContentStatus = attribValue.ToString();
            }
            else if (name.Equals("ContentType"))
            {
                document.PackageProperties.ContentType = attribValue.ToString();
            }
            else if (name.Equals("Created"))
            {
                // The value passes through its text form into Convert.ToDateTime, which parses
                // with the current culture; text that does not parse throws FormatException.
                document.PackageProperties.Created = Convert.ToDateTime(attribValue.ToString());
            }
            else if (name.Equals("Author"))
            {
                // Author is stored in Creator, matching GetBuiltInPropertyValues.
                document.PackageProperties.Creator = attribValue.ToString();
            }
            else if (name.Equals("Comments"))
            {
                document.PackageProperties.Description = attribValue.ToString();
            }
            else if (name.Equals("Identifier"))
            {
                document.PackageProperties.Identifier = attribValue.ToString();
            }
            else if (name.Equals("Keywords"))
            {
                document.PackageProperties.Keywords = attribValue.ToString();
            }
            else if (name.Equals("Language"))
            {
                document.PackageProperties.Language = attribValue.ToString();
            }
            else if (name.Equals("LastModifiedBy"))
            {
                document.PackageProperties.LastModifiedBy = attribValue.ToString();
            }
            else if (name.Equals("LastPrinted"))
            {
                document.PackageProperties.LastPrinted = Convert.ToDateTime(attribValue.ToString());
            }
            else if (name.Equals("Modified"))
            {
                document.PackageProperties.Modified = Convert.ToDateTime(attribValue.ToString());
            }
            else if (name.Equals("Revision"))
            {
                document.PackageProperties.Revision = attribValue.ToString();
            }
            else if (name.Equals("Subject"))
            {
                document.PackageProperties.Subject = attribValue.ToString();
            }
            else if (name.Equals("Title"))
            {
                document.PackageProperties.Title = attribValue.ToString();
            }
            else if (name.Equals("Version"))
            {
                document.PackageProperties.Version = attribValue.ToString();
            }
            else
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// VerifyXmlChars throws on the first character not allowed in XML, such as U+0001, and
        /// also on null; every exception is caught here, so all these cases give false.
        /// </summary>
        public static bool IsValidXmlString(string text)
        {
            try
            {
                XmlConvert.VerifyXmlChars(text);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Looks for the custom property _MarkAsFinal of class CustProperties and returns its
        /// Boolean value; a null list gives false and leaves _isFinal as it was.
        /// </summary>
        public static bool IsDocumentMarkedAsFinal(List<DocumentAttributeValue> attributeValues)
        {
            if (null == attributeValues)
                return false;

            // Clearing the field first makes the next check always pass, so the lookup runs again
            // on every call.
            _isFinal = null;
            if (!_isFinal.HasValue)
            {
                _isFinal = false;
                // With duplicates, the first match wins. ClassName and Name are compared
                // case-sensitively and must not be null on any entry the search reaches.
                var property = attributeValues.Where(p => p.ClassName.Equals("CustProperties") && p.Name.Equals("_MarkAsFinal")).FirstOrDefault();
                if (null != property)
                    _isFinal = (bool) property.Value;
            }

            // Gives false when no _MarkAsFinal property is present.
            return _isFinal.Value;
        }
    }
}
