/*
 * Reads a snapshot of one spreadsheet's property values when constructed, then lets the caller
 * walk it, read each entry and write values back into the document. Custom properties come first,
 * each converted from its variant element to a .NET value. They are followed by the built-in
 * values from Utils and by the extended properties Manager, HyperlinkBase and Company. Next,
 * Compare and the -1 End sentinel behave as in ExcelDefinitionIterator. SetValue writes to the
 * live document through the entry at the current index, then stores the caller's object in the
 * snapshot, so later reads from this iterator see the new value without rereading the document.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using AttributeExchangeOffice;
using Interop.AttributeExchangeOffice;

using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.ExtendedProperties;
using DocumentFormat.OpenXml.Office2010.ExcelAc;
using DocumentFormat.OpenXml.Office2010.Excel;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.CustomProperties;
using DocumentFormat.OpenXml.VariantTypes;

namespace AttributeExchangeOffice
{
    public class ExcelValueIterator : Interop.AttributeExchangeOffice.IAttributeValueIterator
    {
        // Document to get values from
        private SpreadsheetDocument m_document;
        // List of values that we get out of the document directly
        // Consider this list as a snapshot of the document properties
        private List<DocumentAttributeValue> m_attributeValues;
        // index where we are
        private int m_index;

        /// <summary>
        /// Both Begin and End iterators take a snapshot. For a writable document, construction can
        /// add an extended properties part and empty elements to the document.
        /// </summary>
        public ExcelValueIterator(SpreadsheetDocument document, bool toEnd = false)
        {
            m_index = 0;
            m_document = document;
            m_attributeValues = new List<DocumentAttributeValue>();
            if (null != m_document) // Something to iterate
            {
                Initialize();
            }

            if (toEnd)
                m_index = -1;
        }

        private void Initialize()
        {
            // Custom values precede built-in ones, matching the order ExcelDefinitionIterator
            // uses, so the same index names the same property in both while their lengths agree.
            InitCustomDocumentProperties();
            InitBuiltInDocumentProperties();
        }

        // Init our snapshot with BuiltIn properties values
        private void InitBuiltInDocumentProperties()
        {
            // Built-in values from Utils come first, then the three extended properties below.
            m_attributeValues.AddRange(Utils.GetBuiltInPropertyValues(m_document));

            // A document opened for reading without the part has none of the three below
            if (m_document.ExtendedFilePropertiesPart == null)
            {
                // Returning here makes the value list three entries shorter than the definition
                // list for the same document. A writable document gets an empty part instead, so
                // it always reports the three.
                if (m_document.FileOpenAccess == FileAccess.Read) return;
                m_document.AddExtendedFilePropertiesPart().Properties = new DocumentFormat.OpenXml.ExtendedProperties.Properties();
            }
            // Missing elements are created empty so the InnerText reads below give an empty string
            // instead of failing on null. This edits the in-memory document as a side effect of
            // iterating.
            if (m_document.ExtendedFilePropertiesPart.Properties.Manager == null) m_document.ExtendedFilePropertiesPart.Properties.Manager = new Manager();
            if (m_document.ExtendedFilePropertiesPart.Properties.HyperlinkBase == null) m_document.ExtendedFilePropertiesPart.Properties.HyperlinkBase = new HyperlinkBase();
            if (m_document.ExtendedFilePropertiesPart.Properties.Company == null) m_document.ExtendedFilePropertiesPart.Properties.Company = new Company();

            // Extended property values are always reported as strings, empty when the element has
            // no text.
            m_attributeValues.Add(new DocumentAttributeValue("Manager", "BuiltinProperties", AttributeType.AttributeTypeString, m_document.ExtendedFilePropertiesPart.Properties.Manager.InnerText));
            m_attributeValues.Add(new DocumentAttributeValue("HyperlinkBase", "BuiltinProperties", AttributeType.AttributeTypeString, m_document.ExtendedFilePropertiesPart.Properties.HyperlinkBase.InnerText));
            m_attributeValues.Add(new DocumentAttributeValue("Company", "BuiltinProperties", AttributeType.AttributeTypeString, m_document.ExtendedFilePropertiesPart.Properties.Company.InnerText));
        }

        // Init our snapshot with Custom properties values
        private void InitCustomDocumentProperties()
        {
            // Lets read first info we have
            if (null != m_document.CustomFilePropertiesPart)
            {
                DocumentFormat.OpenXml.CustomProperties.Properties properties = m_document.CustomFilePropertiesPart.Properties;
                foreach (CustomDocumentProperty p in properties)
                {
                    // Name and type come from the property; the value comes from GetPropertyValue
                    // and can be null.
                    m_attributeValues.Add(new DocumentAttributeValue(p.Name, "CustProperties", Utils.GetAttributeType(p), GetPropertyValue(p)));
                }
            }
        }

        /// <summary>
        /// Converts a custom property's variant text into a .NET object chosen by its Utils
        /// property type: Text gives a string, integer gives Int32, double gives Double, date gives
        /// a string and YesNo gives Boolean. Empty text in any non-text type, a type outside the
        /// switch, and any conversion failure all give null instead of an exception. As a result,
        /// one malformed property cannot stop the snapshot from being built.
        /// </summary>
        private object GetPropertyValue(CustomDocumentProperty property)
        {
            try
            {
                PropertyType type = Utils.GetPropertyType(property);
                switch (type)
                {
                    case PropertyType.Text:
                        // Text is returned as stored, including an empty string.
                        return property.VTLPWSTR.InnerText;
                    case PropertyType.NumberInteger:
                        if (String.IsNullOrEmpty(property.VTInt32.InnerText))
                            return null;
                        return Convert.ToInt32(property.VTInt32.InnerText);
                    case PropertyType.NumberDouble:
                        if (String.IsNullOrEmpty(property.VTDouble.InnerText))
                            return null;
                        // The invariant culture matches SetCustomPropertyValue, which writes
                        // doubles with it, so "2.5" reads back as 2.5 in any locale.
                        return Convert.ToDouble(property.VTDouble.InnerText, System.Globalization.CultureInfo.InvariantCulture);
                    case PropertyType.DateTime:
                        // The date is converted to UTC and returned as text in the sortable "s"
                        // pattern, yyyy-MM-ddTHH:mm:ss, with a literal Z appended; fractions of a
                        // second are dropped.
                        if (String.IsNullOrEmpty(property.VTFileTime.InnerText))
                            return null;
                        Convert.ToDateTime(property.VTFileTime.InnerText);
                        // Use format so AEI doesn't throw an error for millseconds in the data
                        return String.Format("{0:s}Z", Convert.ToDateTime(property.VTFileTime.InnerText).ToUniversalTime());
                    case PropertyType.YesNo:
                        if (String.IsNullOrEmpty(property.VTBool.InnerText))
                            return null;
                        // Convert.ToBoolean accepts only "true" or "false" in any letter case.
                        // Other text, such as "1", throws and ends in null through the catch.
                        return Convert.ToBoolean(property.VTBool.InnerText);
                }
            }
            catch (Exception)
            {
                //swallow
            }
            // Reached after a swallowed exception or for a property type the switch does not
            // handle.
            return null;
        }

        /// <summary>
        /// Move the iterator from one to the next property
        /// </summary>
        public void Next()
        {
            // Past the last value the index becomes -1 and stays there, as in
            // ExcelDefinitionIterator.Next.
            if (m_index != -1) // End()
            {
                m_index++;
                if (m_index >= m_attributeValues.Count)
                {
                    m_index = -1; // End()
                }
            }
        }

        /// <summary>
        /// Compare two iterators 
        /// </summary>
        public int Compare(Interop.AttributeExchangeOffice.IAttributeValueIterator b)
        {
            // Are they equal?
            int equal = 1;
            if (null == b)
            {
                equal = 0;
            }
            else
            {
                // An argument that is not an ExcelValueIterator makes this cast throw
                // InvalidCastException.
                ExcelValueIterator valueIterator = (ExcelValueIterator)b;
                if (!EqualityComparer<SpreadsheetDocument>.Default.Equals(m_document, valueIterator.m_document))
                {
                    equal = 0;
                }
                else
                {
                    // With four values, Begin at 0 and End at -1 differ, and 0 < 4, so 0 is
                    // returned; two End iterators at -1 stay equal.
                    if (m_index != valueIterator.m_index)
                    {
                        // We only careful about being match or not.
                        if (m_index < m_attributeValues.Count || valueIterator.m_index < m_attributeValues.Count)
                            equal = 0;
                    }
                }
            }

            return equal;
        }


        /// <summary>
        /// Get name of the property
        /// </summary>
        public string GetName()
        {
            // Index -1 means End, so reading there throws ArgumentException; GetClassName,
            // GetType, GetValue and SetValue use the same guard.
            if (m_index > m_attributeValues.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }

            return m_attributeValues.ElementAt(m_index).Name;
        }

        /// <summary>
        /// Get the parent property type for th current property.
        /// </summary>
        /// <returns></returns>
        public string GetClassName()
        {
            if (m_index > m_attributeValues.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }

            return m_attributeValues.ElementAt(m_index).ClassName;
        }

        /// <summary>
        /// Get type of the current property 
        /// </summary>
        AttributeType IAttributeValueIterator.GetType()
        {
            if (m_index > m_attributeValues.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }

            return m_attributeValues.ElementAt(m_index).Type;
        }

        /// <summary>
        /// Get value of the current property 
        /// </summary>
        public object GetValue()
        {
            if (m_index > m_attributeValues.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }

            // Returns the snapshot value. This can be null for an empty or unparsable custom
            // property, or it can be the object last passed to SetValue.
            return m_attributeValues.ElementAt(m_index).Value;
        }

        /// <summary>
        /// Get whether the attribute value is readable 
        /// </summary>
        public int GetIsReadable()
        {
            if (null != m_document)
                return 1;
            else
                return 0;
        }

        /// <summary>
        /// Get Whether the attribute value is writable (Shouldn't already be marked as final) 
        /// </summary>
        public int GetIsWritable()
        {
            // Writable only when the document was opened for writing and
            // Utils.IsDocumentMarkedAsFinal, given this snapshot rather than the live document,
            // says it is not final; otherwise 0.
            if (null != m_document)
            {
                if (m_document.FileOpenAccess != FileAccess.Read)
                {
                    if (!Utils.IsDocumentMarkedAsFinal(m_attributeValues))
                        return 1;
                }
            }
            return 0;
        }

        /// <summary>
        /// Set value to the current attribute 
        /// </summary>
        public void SetValue(ref object attribValue)
        {
            // Checks run in this order: position, then XML-valid text, then access. A null
            // attribValue throws NullReferenceException at the ToString call below.
            if (m_index > m_attributeValues.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }

            // The value's string form is checked even for numbers, booleans and dates, because
            // every type ends up stored as XML text.
            if (!Utils.IsValidXmlString(attribValue.ToString()))
            {
                throw new ArgumentException("Value contains invalid characters");
            }

            if (m_document.FileOpenAccess == FileAccess.Read)
            {
                throw new System.InvalidOperationException("Properties cannot be set for ReadOnly document");
            }

            // ClassName decides the route. Custom entries are written to the matching
            // CustomDocumentProperty and built-in ones through SetBuiltInPropertyValue; any other
            // class name leaves both the document and the snapshot unchanged.
            if (m_attributeValues.ElementAt(m_index).ClassName.Equals("CustProperties"))
            {
                if (null == m_document.CustomFilePropertiesPart)
                {
                    m_document.AddCustomFilePropertiesPart();
                }

                DocumentFormat.OpenXml.CustomProperties.Properties properties = m_document.CustomFilePropertiesPart.Properties;
                foreach (CustomDocumentProperty p in properties)
                {
                    // Names are compared with ordinal, case-sensitive equality, and the loop does
                    // not stop at a match, so every property with exactly this name is written.
                    // The snapshot is updated only after SetCustomPropertyValue returns, so a
                    // rejected value leaves it unchanged.
                    if ((string)p.Name == m_attributeValues.ElementAt(m_index).Name)
                    {
                        SetCustomPropertyValue(p, attribValue);
                        // Update our snapshot too
                        m_attributeValues.ElementAt(m_index).Value = attribValue;
                    }
                }
            }
            else if (m_attributeValues.ElementAt(m_index).ClassName.Equals("BuiltinProperties"))
            {
                // If SetBuiltInPropertyValue throws, the snapshot keeps its old value.
                SetBuiltInPropertyValue(attribValue);
                // Update our snapshot too
                m_attributeValues.ElementAt(m_index).Value = attribValue;
            }

        }

        /// <summary>
        /// Lets Utils.SetBuiltInPropertyValue try the name first. When it returns false, the three
        /// extended properties are handled here by replacing the element with a new one holding the
        /// value's text. The extended part exists at this point because the constructor creates it
        /// for any writable document, and SetValue has already rejected read-only ones. A name
        /// matched by neither route is ignored.
        /// </summary>
        private void SetBuiltInPropertyValue(object attribValue)
        {
            if (m_attributeValues.ElementAt(m_index).ClassName.Equals("BuiltinProperties"))
            {
                if (Utils.SetBuiltInPropertyValue(m_document, m_attributeValues.ElementAt(m_index).Name, attribValue))
                {
                    return;
                }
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
        /// Writes attribValue into the variant element chosen by Utils.GetPropertyType and throws
        /// ArgumentException when the value's runtime type does not fit. The type checks are exact:
        /// integers must be boxed Int32, so a long is rejected, and doubles must be Double, so a
        /// float is rejected. Property types outside the switch are left unchanged.
        /// </summary>
        private void SetCustomPropertyValue(CustomDocumentProperty property, object attribValue)
        {
            PropertyType type = Utils.GetPropertyType(property);
            switch (type)
            {
                case PropertyType.Text:
                    // Any object is accepted for text and stored as its ToString result.
                    property.VTLPWSTR = new VTLPWSTR(attribValue.ToString());
                    break;
                case PropertyType.NumberInteger:
                    if (attribValue is Int32)
                    {
                        // Only reached for a boxed Int32, so ToString yields plain digits such as
                        // "42" or "-7".
                        property.VTInt32 = new VTInt32(attribValue.ToString());
                    }
                    else
                        throw new ArgumentException("Invalid integer format");
                    break;
                case PropertyType.NumberDouble:
                    if (attribValue is double)
                    {
                        // Written with the invariant culture, so 2.5 is stored as "2.5" even where
                        // the comma is the decimal separator, which is how GetPropertyValue parses
                        // it back.
                        property.VTDouble = new VTDouble(Convert.ToString(attribValue, System.Globalization.CultureInfo.InvariantCulture));
                    }
                    else
                        throw new ArgumentException("Invalid double format");
                    break;
                case PropertyType.DateTime:
                    try
                    {
                        // A DateTime is used directly, while a string is first parsed by
                        // Convert.ToDateTime in the current culture. Both are written in the
                        // sortable pattern followed by a literal Z.
                        if (attribValue is DateTime)
                        {
                            // Use format so AEI doesn't throw an error for millseconds in the data
                            property.VTFileTime = new VTFileTime(String.Format("{0:s}Z", Convert.ToDateTime(attribValue)));
                        }
                        else if (attribValue is string)
                        {
                            // Use format so AEI doesn't throw an error for millseconds in the data
                            property.VTFileTime = new VTFileTime(String.Format("{0:s}Z", Convert.ToDateTime(attribValue)));
                        }
                        else
                            throw new ArgumentException("Invalid date format");
                    }
                    catch (Exception e) // Can't convert to DateTime - bad format
                    {
                        // Parse failures and the non-date ArgumentException thrown above both end
                        // here, so the caller always gets an ArgumentException with the cause as
                        // its inner exception.
                        throw new ArgumentException("Invalid date format", e);
                    }
                    break;
                case PropertyType.YesNo:
                    if (attribValue is Boolean)
                    {
                        // Booleans are stored lower-case, as "true" or "false", which
                        // GetPropertyValue reads back with Convert.ToBoolean.
                        property.VTBool = new VTBool(Convert.ToBoolean(attribValue).ToString().ToLower());
                    }
                    else
                        throw new ArgumentException("Invalid boolean format");
                    break;
            }
        }
    }
}
