/*
 * Reads and writes presentation properties through an iterator whose values are captured at
 * construction. Custom properties come first, with their text converted to typed values, then the
 * built-in values from Utils, then Manager, HyperlinkBase and Company from the extended-properties
 * part. m_index walks the list and -1 marks past the end, as with End. GetValue reads the captured
 * list. SetValue writes the new value into the document XML and into the captured entry, so later
 * iterators read it back from the XML while other existing iterators keep their old values.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.CustomProperties;
using System.IO;

namespace AttributeExchangeOffice
{
    public class PresentationValueIterator : Interop.AttributeExchangeOffice.IAttributeValueIterator 
    {
        PresentationDocument m_document;
        /// <summary>
        /// Captured values, in the order described; GetValue returns these rather than re-reading
        /// the XML.
        /// </summary>
        List<DocumentAttributeValue> m_attributeValues;
        /// <summary>
        /// Position in m_attributeValues; -1 means past the end.
        /// </summary>
        int m_index = 0;

        public PresentationValueIterator(PresentationDocument document, Boolean toEnd = false)
        {
            m_document = document;
            m_attributeValues = new List<DocumentAttributeValue>();

            if (null != m_document)
            {
                Initialize();
            }

            // Matches the -1 that Next leaves after the last entry, so Compare with an End
            // iterator finds the finish.
            if (toEnd)
                m_index = -1;
        }

        private void Initialize()
        {
            InitCustomDocumentProperties();
            InitBuiltInDocumentProperties();
        }

        private void InitBuiltInDocumentProperties()
        {
            m_attributeValues.AddRange(Utils.GetBuiltInPropertyValues(m_document));

            // For a writable document a missing part is created, which also ensures
            // SetBuiltInPropertyValue later finds the part for these three names.
            if (null == m_document.ExtendedFilePropertiesPart)
            {
                // a document opened for reading without the part has none of the three below
                if (FileAccess.Read == m_document.FileOpenAccess)
                    return;
                // The new part gets an empty root, so the three null checks below all fire and
                // fill it.
                m_document.AddExtendedFilePropertiesPart().Properties = new DocumentFormat.OpenXml.ExtendedProperties.Properties();
            }

            // Missing elements are added empty so that the InnerText reads below give an empty
            // string; in a writable document these additions become part of the package.
            if (null == m_document.ExtendedFilePropertiesPart.Properties.Manager)
            {
                m_document.ExtendedFilePropertiesPart.Properties.Manager =
                        new DocumentFormat.OpenXml.ExtendedProperties.Manager();
            }

            if (null == m_document.ExtendedFilePropertiesPart.Properties.HyperlinkBase)
            {
                m_document.ExtendedFilePropertiesPart.Properties.HyperlinkBase =
                        new DocumentFormat.OpenXml.ExtendedProperties.HyperlinkBase();
            }

            if (null == m_document.ExtendedFilePropertiesPart.Properties.Company)
            {
                m_document.ExtendedFilePropertiesPart.Properties.Company =
                        new DocumentFormat.OpenXml.ExtendedProperties.Company();
            }

            // These three values are kept as raw strings, which are empty when the element has no
            // text.
            m_attributeValues.Add(new DocumentAttributeValue("Manager", "BuiltinProperties",
                Interop.AttributeExchangeOffice.AttributeType.AttributeTypeString,
                m_document.ExtendedFilePropertiesPart.Properties.Manager.InnerText));
            m_attributeValues.Add(new DocumentAttributeValue("HyperlinkBase", "BuiltinProperties",
                Interop.AttributeExchangeOffice.AttributeType.AttributeTypeString,
                m_document.ExtendedFilePropertiesPart.Properties.HyperlinkBase.InnerText));
            m_attributeValues.Add(new DocumentAttributeValue("Company", "BuiltinProperties",
                Interop.AttributeExchangeOffice.AttributeType.AttributeTypeString,
                m_document.ExtendedFilePropertiesPart.Properties.Company.InnerText));
        }

        private void InitCustomDocumentProperties()
        {
            if (null != m_document.CustomFilePropertiesPart)
            {
                var cstProps = m_document.CustomFilePropertiesPart.Properties;

                foreach(var property in cstProps)
                {
                    CustomDocumentProperty attrProperty = (CustomDocumentProperty) property;                                        
                        // The value comes from GetPropertyValue, which yields null for empty or
                        // unreadable content.
                        m_attributeValues.Add(new DocumentAttributeValue(attrProperty.Name, 
                            "CustProperties",
                            Utils.GetAttributeType(attrProperty),
                            GetPropertyValue(attrProperty)));                    
                }
            }
        }

        //Converts CustomDocumentProperty presentations
        private object GetPropertyValue(CustomDocumentProperty property)
        {
            // Any failure, such as a missing typed child or text that will not parse, makes the
            // value null instead of stopping construction.
            try
            {
                switch (Utils.GetPropertyType(property))
                {
                    case PropertyType.Text:
                        return property.VTLPWSTR.InnerText;
                    case PropertyType.NumberInteger:
                        if (String.IsNullOrEmpty(property.VTInt32.InnerText))
                            return null;
                        // Integer text is parsed with the current culture.
                        return Convert.ToInt32(property.VTInt32.InnerText);
                    case PropertyType.NumberDouble:
                        if (String.IsNullOrEmpty(property.VTDouble.InnerText))
                            return null;
                        // Parsing with the invariant culture means "1.5" reads the same whatever
                        // the thread culture.
                        return Convert.ToDouble(property.VTDouble.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                    case PropertyType.DateTime:
                        if (String.IsNullOrEmpty(property.VTFileTime.InnerText))
                            return null;
                        // This first conversion only validates the text; a bad string throws here
                        // and ends in the catch, which returns null.
                        Convert.ToDateTime(property.VTFileTime.InnerText); // to check that string is date time string it will be thrown into exception
                        // Dates are returned as strings in the sortable yyyy-MM-ddTHH:mm:ss
                        // pattern followed by Z, after conversion to UTC, not as DateTime objects.
                        return String.Format("{0:s}Z", Convert.ToDateTime(property.VTFileTime.InnerText).ToUniversalTime());
                    case PropertyType.YesNo:
                        if (String.IsNullOrEmpty(property.VTBool.InnerText))
                            return null;
                        // Only "true" or "false", in any case, parse; text such as "1" throws and
                        // becomes null.
                        return Convert.ToBoolean(property.VTBool.InnerText);
                }
            }
            catch(Exception)
            {
                return null;
            }
            // A property type outside these five yields null.
            return null;
        }

        // Navigate to next member of the collection
        public void Next()
        {
            // Once at -1 the index stays there; stepping past the last entry sets -1.
            if (m_index != -1)
            {
                m_index++;
                if (m_index >= m_attributeValues.Count)
                    m_index = -1;
            }
        }

        // Compares current pointer to the pointer contained in the parameter
        public int Compare(Interop.AttributeExchangeOffice.IAttributeValueIterator iter) 
        {
            if (iter == null)
                return 0;
            // An iterator of any other implementing type makes this cast throw
            // InvalidCastException.
            PresentationValueIterator it = (PresentationValueIterator)iter;
            if (!EqualityComparer<PresentationDocument>.Default.Equals(m_document, it.m_document))
            {
                return 0;
            }

            if (m_index != it.m_index)
            {
                // Next never leaves an index at or beyond Count, so differing indexes always give
                // 0; 1 therefore means same document and same position.
                if (m_index < m_attributeValues.Count || it.m_index < m_attributeValues.Count)
                    return 0;
            }

            return 1;
        }

        // Retrieves name of an attribute, referenced by the pointer
        public string GetName()
        {
            // Index -1, the past-the-end position, is rejected before the list is read.
            if (m_index > m_attributeValues.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }
            else
            {
                return m_attributeValues.ElementAt(m_index).Name;
            }
        }

        // Retrieves class of an attribute, referenced by the pointer
        // Possible values: BuiltInProperties and CustProperties
        public string GetClassName()
        {
            if (m_index > m_attributeValues.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }
            else
            {
                return m_attributeValues.ElementAt(m_index).ClassName;
            }
        }

        // Retrieves type of an attribute, referenced by the pointer
        Interop.AttributeExchangeOffice.AttributeType Interop.AttributeExchangeOffice.IAttributeValueIterator.GetType()
        {
            if (m_index > m_attributeValues.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }
            else
            {
                return m_attributeValues.ElementAt(m_index).Type;
            }
        }

        // Returns true if document is opened and therefore attribute is readable
        public int GetIsReadable()
        {
            if (null != m_document)
                return 1;

            return 0;
        }

        // Returns true if document is opened for write and document is not in "final" state for markers
        public int GetIsWritable()
        {
            if (null != m_document)
            {
                if (m_document.FileOpenAccess != FileAccess.Read)
                {
                    // The final-state check looks at the captured values, so it reflects the
                    // document as it was when this iterator was built or last set.
                    if (!Utils.IsDocumentMarkedAsFinal(m_attributeValues))
                        return 1;
                }
            }
            return 0;
         }

        // Retrieves value of an attribute, referenced by the pointer
        public object GetValue()
        {
            if (m_index > m_attributeValues.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }
            else
            {                
                // The value is the one captured at construction or stored by this iterator's
                // SetValue.
                return m_attributeValues.ElementAt(m_index).Value;                
            }
        }

        // Sets value of the item in the collection
        public void SetValue(ref object attribValue)
        {
            if (m_index > m_attributeValues.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }
            else
            {
                // Every value is validated through its string form, whatever its type, before any
                // access check or write.
                if (false == Utils.IsValidXmlString(attribValue.ToString()))
                {
                    throw new ArgumentException("Value contains invalid characters");
                }

                if (FileAccess.Read == m_document.FileOpenAccess)
                {
                    throw new InvalidOperationException("Properties cannot be set for ReadOnly document");
                }

                // Class strings are compared case-sensitively here, unlike in AddAttribute.
                if (m_attributeValues.ElementAt(m_index).ClassName.Equals("CustProperties"))
                {

                    if (null == m_document.CustomFilePropertiesPart)
                    {
                        m_document.AddCustomFilePropertiesPart();                        
                    }

                    var cstProps = m_document.CustomFilePropertiesPart.Properties;
                    foreach (var property in cstProps)
                    {
                        CustomDocumentProperty attrProperty = (CustomDocumentProperty)property;
                        // Names are compared exactly, including case; each custom property with
                        // that name gets the value.
                        if ((string)attrProperty.Name == m_attributeValues.ElementAt(m_index).Name)
                        {
                            SetCustomPropertyValue(attrProperty, attribValue);
                            // The captured entry keeps the object as passed, so a DateTime set
                            // here is returned as a DateTime by this iterator but read back as a
                            // string by a new one.
                            m_attributeValues.ElementAt(m_index).Value = attribValue;
                        }
                    }
                }
                else if (m_attributeValues.ElementAt(m_index).ClassName.Equals("BuiltinProperties"))
                {
                    // The element is written first, so a rejected value leaves the captured entry
                    // unchanged.
                    SetBuiltInPropertyValue(attribValue);
                    m_attributeValues.ElementAt(m_index).Value = attribValue;
                }
            }
        }

        //Set new value for a buil-in value
        private void SetBuiltInPropertyValue(object attribValue)
        {
            if (m_attributeValues.ElementAt(m_index).ClassName.Equals("BuiltinProperties"))
            {
                // Utils handles its own built-in names and returns true; otherwise the three
                // extended names are handled below. For these, the part exists because SetValue
                // refuses read-only documents, and a writable document gets the part at
                // construction.
                if (true == Utils.SetBuiltInPropertyValue(m_document, m_attributeValues.ElementAt(m_index).Name, attribValue))
                {
                    //OK
                }
                else if (m_attributeValues.ElementAt(m_index).Name.Equals("Manager"))
                {
                    // The element is replaced by a new one holding the string form of the value.
                    m_document.ExtendedFilePropertiesPart.Properties.Manager =
                        new DocumentFormat.OpenXml.ExtendedProperties.Manager(attribValue.ToString());
                }
                else if (m_attributeValues.ElementAt(m_index).Name.Equals("HyperlinkBase"))
                {
                    m_document.ExtendedFilePropertiesPart.Properties.HyperlinkBase =
                        new DocumentFormat.OpenXml.ExtendedProperties.HyperlinkBase(attribValue.ToString());
                }
                else if (m_attributeValues.ElementAt(m_index).Name.Equals("Company"))
                {
                    m_document.ExtendedFilePropertiesPart.Properties.Company =
                        new DocumentFormat.OpenXml.ExtendedProperties.Company(attribValue.ToString());
                }
            }
        }

        //Set new value for a custom value
        private void SetCustomPropertyValue(CustomDocumentProperty property, object attribValue)
        {
            // The type comes from the existing property, so a property's stored type never
            // changes; the value must already have the matching CLR type, except that Text accepts
            // anything through ToString.
            switch (Utils.GetPropertyType(property))
            {
                case PropertyType.Text:
                    property.VTLPWSTR = new DocumentFormat.OpenXml.VariantTypes.VTLPWSTR(attribValue.ToString());
                    break;
                case PropertyType.NumberInteger:
                    if (attribValue is Int32)
                    {
                        // Only a boxed Int32 is accepted; for example, a Double 5.0 for an integer
                        // property throws.
                        property.VTInt32 = new DocumentFormat.OpenXml.VariantTypes.VTInt32(attribValue.ToString());
                    }
                    else
                        throw new ArgumentException("Invalid integer format");
                    break;
                case PropertyType.NumberDouble:
                    if (attribValue is Double)
                    {
                        // The invariant culture writes a dot as the decimal separator, matching
                        // the invariant parsing used when values are read.
                        property.VTDouble = new DocumentFormat.OpenXml.VariantTypes.VTDouble(Convert.ToString(attribValue, System.Globalization.CultureInfo.InvariantCulture));
                    }
                    else
                        throw new ArgumentException("Invalid double format");
                    break;
                case PropertyType.DateTime:
                    try
                    {
                        if (attribValue is DateTime)
                        {
                            // The value is formatted with the sortable pattern plus Z without any
                            // time-zone conversion.
                            property.VTFileTime = new DocumentFormat.OpenXml.VariantTypes.VTFileTime(String.Format("{0:s}Z",Convert.ToDateTime(attribValue)));
                        }
                        else if (attribValue is String)
                        {
                            // String input is parsed with the current culture; unparsable text
                            // throws and is rewrapped below.
                            property.VTFileTime = new DocumentFormat.OpenXml.VariantTypes.VTFileTime(String.Format("{0:s}Z", Convert.ToDateTime(attribValue)));
                        }
                        else
                            throw new ArgumentException("Invalid date format");
                    }
                    catch (Exception e)
                    {
                        // Every failure in this case, including the unsupported-type throw just
                        // above, surfaces as an ArgumentException with the original as its inner
                        // exception.
                        throw new ArgumentException("Invalid date format", e);
                    }
                    break;
                case PropertyType.YesNo:
                    if (attribValue is Boolean)
                    {
                        // The boolean is written as lower-case "true" or "false".
                        property.VTBool = new DocumentFormat.OpenXml.VariantTypes.VTBool(Convert.ToBoolean(attribValue).ToString().ToLower());
                    }
                    else
                        throw new ArgumentException("Invalid boolean format");
                    break;
            }
        }
    }
}
