/*
 * Reads the current values of a Word document's custom and built-in properties into a list, lets
 * callers walk them, and writes new values back. The constructor gathers entries in the same order
 * as WordDefinitionIterator: custom properties converted to .NET values, then Utils built-ins,
 * then Manager, HyperlinkBase and Company from the extended properties part. For a writable
 * document, gathering can create that part and empty elements inside it. SetValue writes to the
 * document through type-specific setters and then updates the cached entry, so GetValue reflects
 * the write without rebuilding the iterator.
 */
using DocumentFormat.OpenXml.CustomProperties;
using DocumentFormat.OpenXml.Packaging;
using System;
using System.Collections.Generic;
using System.Linq;
using Interop.AttributeExchangeOffice;
using DocumentFormat.OpenXml.ExtendedProperties;
using DocumentFormat.OpenXml.VariantTypes;
using System.IO;

namespace AttributeExchangeOffice
{
    /// <summary>
    /// Summary description for WordValueIterator.
    /// </summary>
    public class WordValueIterator : IAttributeValueIterator
    {
        /// <summary>
        /// A null document leaves the list empty. With toEnd the index is set to -1 after the
        /// values are gathered.
        /// </summary>
        public WordValueIterator(WordprocessingDocument document, bool toEnd = false)
        {
            m_index = 0;
            m_document = document;
            m_attributeValues = new List<DocumentAttributeValue>();

            if (null != m_document)
            {
                Initialize();
            }

            if (toEnd)
                m_index = -1;
        }

        private void Initialize()
        {
            InitCustomDocumentProperties();
            InitBuiltInDocumentProperties();
        }

        /// <summary>
        /// The three extended entries are added only when the part exists or can be created. A
        /// read-only document without the part therefore lists just the custom and Utils entries.
        /// </summary>
        private void InitBuiltInDocumentProperties()
        {
            m_attributeValues.AddRange(Utils.GetBuiltInPropertyValues(m_document));

            if (null == m_document.ExtendedFilePropertiesPart)
            {
                // a document opened for reading without the part has none of the three below
                if (FileAccess.Read == m_document.FileOpenAccess)
                    return;
                // The part is created with an empty Properties root so the null checks below can
                // add the three elements. SetBuiltInPropertyValue later relies on this part being
                // present for writable documents.
                m_document.AddExtendedFilePropertiesPart().Properties = new DocumentFormat.OpenXml.ExtendedProperties.Properties();
            }

            // Missing elements are added empty, so the InnerText reads below yield an empty string
            // instead of failing on null.
            if (null == m_document.ExtendedFilePropertiesPart.Properties.Manager)
            {
                m_document.ExtendedFilePropertiesPart.Properties.Manager = new Manager();
            }

            if (null == m_document.ExtendedFilePropertiesPart.Properties.HyperlinkBase)
            {
                m_document.ExtendedFilePropertiesPart.Properties.HyperlinkBase = new HyperlinkBase();
            }

            if (null == m_document.ExtendedFilePropertiesPart.Properties.Company)
            {
                m_document.ExtendedFilePropertiesPart.Properties.Company = new Company();
            }

            m_attributeValues.Add(new DocumentAttributeValue("Manager", "BuiltinProperties", AttributeType.AttributeTypeString,
                m_document.ExtendedFilePropertiesPart.Properties.Manager.InnerText));
            m_attributeValues.Add(new DocumentAttributeValue("HyperlinkBase", "BuiltinProperties", AttributeType.AttributeTypeString,
                m_document.ExtendedFilePropertiesPart.Properties.HyperlinkBase.InnerText));
            m_attributeValues.Add(new DocumentAttributeValue("Company", "BuiltinProperties", AttributeType.AttributeTypeString,
                m_document.ExtendedFilePropertiesPart.Properties.Company.InnerText));
        }

        private void InitCustomDocumentProperties()
        {
            if (null != m_document.CustomFilePropertiesPart)
            {
                var properties = m_document.CustomFilePropertiesPart.Properties;
                foreach (var data in properties)
                {
                    var property = (CustomDocumentProperty)data;
                                       
                    // The type comes from Utils.GetAttributeType. The value can be null when the
                    // stored text is empty or unreadable.
                    m_attributeValues.Add(new DocumentAttributeValue(property.Name, "CustProperties", Utils.GetAttributeType(property),
                        GetPropertyValue(property)));
                }
            }
        }

        /// <summary>
        /// Converts the stored variant by the type Utils.GetPropertyType reports. Empty text gives
        /// null. Any exception, such as a missing variant element or text that does not parse, is
        /// caught and also gives null.
        /// </summary>
        private object GetPropertyValue(CustomDocumentProperty property)
        {
            try
            {
                switch (Utils.GetPropertyType(property))
                {
                    case PropertyType.Text:                       
                            return property.VTLPWSTR.InnerText;
                 
                    case PropertyType.NumberInteger:
                        if (string.IsNullOrEmpty(property.VTInt32.InnerText)) return null;
                        // Convert.ToInt32 parses with the current culture, so stored text such as
                        // 12.5 throws FormatException and ends up as null.
                        return Convert.ToInt32(property.VTInt32.InnerText);

                    case PropertyType.NumberDouble:
                        if (string.IsNullOrEmpty(property.VTDouble.InnerText)) return null;
                        // The invariant culture reads a stored 1.5 as one and a half whatever the
                        // machine's decimal separator.
                        return Convert.ToDouble(property.VTDouble.InnerText, System.Globalization.CultureInfo.InvariantCulture);

                    case PropertyType.DateTime:
                        if (string.IsNullOrEmpty(property.VTFileTime.InnerText)) return null;
                        // convert to get check if string contains proper data
                        Convert.ToDateTime(property.VTFileTime.InnerText);                            
                        // The text is parsed with the current culture, shifted to UTC and
                        // formatted with the sortable pattern plus Z. The cached value is
                        // therefore a string, not a DateTime.
                        return $"{Convert.ToDateTime(property.VTFileTime.InnerText).ToUniversalTime():s}Z";

                    case PropertyType.YesNo:
                        if (string.IsNullOrEmpty(property.VTBool.InnerText)) return null;
                        // Convert.ToBoolean accepts only true or false in any letter case, so a
                        // stored 1 throws and yields null.
                        return Convert.ToBoolean(property.VTBool.InnerText);
                    default:
                        return null;
                }
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// From the last index the position moves to -1, which equals the End iterator.
        /// </summary>
        public void Next()
        {
            if (m_index == -1)
                return;

            m_index++;
            if (m_index >= m_attributeValues.Count)
            {
                m_index = -1;
            }
        }

        /// <summary>
        /// Same rule as the definition iterator: 1 for equal indexes on the same document instance,
        /// 0 for null or a different document. A non-WordValueIterator argument throws at the cast.
        /// </summary>
        public int Compare(IAttributeValueIterator iter)
        {
            if (null == iter)
                return 0;

            var iterator = (WordValueIterator) iter;
            if (!EqualityComparer<WordprocessingDocument>.Default.Equals(m_document, iterator.m_document))
            {
                return 0;
            }

            if (m_index != iterator.m_index)
            {
                if (m_index < m_attributeValues.Count || iterator.m_index < m_attributeValues.Count)
                    return 0;
            }

            return 1;

        }

        public string GetName()
        {
            // The end position -1 throws ArgumentException. The same check guards every getter and
            // SetValue.
            if (m_index > m_attributeValues.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }

            return m_attributeValues.ElementAt(m_index).Name;
        }

        public string GetClassName()
        {
            if (m_index > m_attributeValues.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }

            return m_attributeValues.ElementAt(m_index).ClassName;
        }

        AttributeType IAttributeValueIterator.GetType()
        {
            if (m_index > m_attributeValues.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }

            return m_attributeValues.ElementAt(m_index).Type;
        }

        public object GetValue()
        {
            if (m_index > m_attributeValues.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }

            // Returns the cached value. For a date property read from the document this is the
            // formatted string, not a DateTime.
            return m_attributeValues.ElementAt(m_index).Value;
        }

        public int GetIsReadable()
        {
            if (null != m_document)
                return 1;

            return 0;
        }

        /// <summary>
        /// Besides write access, Utils.IsDocumentMarkedAsFinal must report false for the values
        /// gathered in the constructor.
        /// </summary>
        public int GetIsWritable()
        {
            if (null != m_document)
            {
                if (m_document.FileOpenAccess != System.IO.FileAccess.Read)
                {
                    if (!Utils.IsDocumentMarkedAsFinal(m_attributeValues))
                        return 1;                    
                }
            }
                

            return 0;
        }

        /// <summary>
        /// Checks run in order: position, XML-valid text, then write access. A null value throws
        /// NullReferenceException at ToString before any of them. The cached value changes only
        /// after the document write returns, so a setter that throws leaves GetValue unchanged.
        /// </summary>
        public void SetValue(ref object attribValue)
        {
            if (m_index > m_attributeValues.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }

            if (!Utils.IsValidXmlString(attribValue.ToString()))
            {
                throw new ArgumentException("Value contains invalid characters");
            }

            if (FileAccess.Read == m_document.FileOpenAccess)
            {
                throw new System.InvalidOperationException("Properties cannot be set for ReadOnly document");
            }

            if (m_attributeValues.ElementAt(m_index).ClassName.Equals("CustProperties"))
            {
                if (null == m_document.CustomFilePropertiesPart)
                {
                    m_document.AddCustomFilePropertiesPart();
                }

                var properties = m_document.CustomFilePropertiesPart.Properties;
                // Every custom property whose name matches is written, so duplicate names all
                // receive the value. If none matches, neither the document nor the cache changes.
                foreach (var data in properties)
                {
                    var property = (CustomDocumentProperty)data;
                    if ((string)property.Name == m_attributeValues.ElementAt(m_index).Name)
                    {
                        SetCustomPropertyValue(property, attribValue);
                        m_attributeValues.ElementAt(m_index).Value = attribValue;
                    }
                }
            }
            else if (m_attributeValues.ElementAt(m_index).ClassName.Equals("BuiltinProperties"))
            {
                SetBuiltInPropertyValue(attribValue);
                m_attributeValues.ElementAt(m_index).Value = attribValue;
            }
        }

        /// <summary>
        /// Utils.SetBuiltInPropertyValue gets the first try. Only when it returns false are the
        /// three extended names handled here, by replacing the element with one holding the value's
        /// text. A name handled by neither leaves the document unchanged, although SetValue still
        /// updates the cache.
        /// </summary>
        private void SetBuiltInPropertyValue(Object attribValue)
        {
            if (m_attributeValues.ElementAt(m_index).ClassName.Equals("BuiltinProperties"))
            {
                if (Utils.SetBuiltInPropertyValue(m_document, m_attributeValues.ElementAt(m_index).Name, attribValue)) { }
                else if (m_attributeValues.ElementAt(m_index).Name.Equals("Manager"))
                {
                    m_document.ExtendedFilePropertiesPart.Properties.Manager = new Manager(attribValue.ToString());
                }
                else if (m_attributeValues.ElementAt(m_index).Name.Equals("HyperlinkBase"))
                {
                    m_document.ExtendedFilePropertiesPart.Properties.HyperlinkBase = new HyperlinkBase(attribValue.ToString());
                }
                else if (m_attributeValues.ElementAt(m_index).Name.Equals("Company"))
                {
                    m_document.ExtendedFilePropertiesPart.Properties.Company = new Company(attribValue.ToString());
                }
            }
        }

        /// <summary>
        /// Writes the value into the variant element matching the property's stored type. A boxed
        /// value of another type is rejected with ArgumentException, and a type not listed here is
        /// left alone without error.
        /// </summary>
        private void SetCustomPropertyValue(CustomDocumentProperty property, Object attribValue)
        {
            switch (Utils.GetPropertyType(property))
            {
                case PropertyType.Text:
                    property.VTLPWSTR = new VTLPWSTR(attribValue.ToString());
                    break;

                case PropertyType.NumberInteger:
                    // Only a boxed int passes. A long 5 or the string "5" throws.
                    if (attribValue is int)
                    {
                        property.VTInt32 = new VTInt32(attribValue.ToString());
                    }
                    else
                        throw new ArgumentException("Invalid integer format");
                    break;

                case PropertyType.NumberDouble:
                    if (attribValue is double)
                    {
                        // Invariant formatting writes 1.5 as 1.5, matching how GetPropertyValue
                        // parses it back.
                        property.VTDouble = new VTDouble(Convert.ToString(attribValue, System.Globalization.CultureInfo.InvariantCulture));
                    }
                    else
                        throw new ArgumentException("Invalid double format");
                    break;

                case PropertyType.DateTime:
                    try
                    {
                        if (attribValue is DateTime)
                        {
                            // The DateTime is formatted with the sortable pattern and a Z suffix
                            // exactly as given, with no conversion to UTC beforehand.
                            property.VTFileTime = new VTFileTime(string.Format("{0:s}Z", Convert.ToDateTime(attribValue)));
                        }
                        else if (attribValue is string) //quirky acrobat
                        {
                            // A string given for a date property is stored as VTLPWSTR text rather
                            // than in VTFileTime.
                            property.VTLPWSTR = new VTLPWSTR(attribValue.ToString());
                        }
                        else
                            throw new ArgumentException("Invalid date format");
                    }
                    catch (Exception e)
                    {
                        // Every failure in this case, including the ArgumentException above, is
                        // rethrown as ArgumentException with the original as its inner exception.
                        throw new ArgumentException("Invalid date format", e);
                    }                        
                    break;

                case PropertyType.YesNo:
                    if (attribValue is bool)
                    {
                        // Boolean.ToString gives True or False, which is lower-cased to true or
                        // false before storing.
                        property.VTBool = new VTBool(Convert.ToBoolean(attribValue).ToString().ToLower());
                    }
                    else
                        throw new ArgumentException("Invalid boolean format");
                    break;
            }
        }

        /// <summary>
        /// Cached entries in the same order as the definitions. SetValue updates their Value in
        /// place.
        /// </summary>
        private List<DocumentAttributeValue> m_attributeValues;
        private WordprocessingDocument m_document;
        /// <summary>
        /// Position: 0 to Count - 1 while on an entry, -1 once past the end.
        /// </summary>
        private int m_index;
    }
}
