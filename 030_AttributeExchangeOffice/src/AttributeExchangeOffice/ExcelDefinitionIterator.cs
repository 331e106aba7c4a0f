/*
 * Builds a list of attribute definitions for one spreadsheet when constructed, then walks it with
 * an integer index in the Begin, End, Next and Compare style of the interop iterator. The list
 * holds the document's custom properties first, tagged CustProperties. Then come the built-in
 * definitions from Utils and the three extended properties Manager, HyperlinkBase and Company,
 * tagged BuiltinProperties. Index -1 marks End, so a caller loops from Begin while Compare against
 * End returns 0, reading name, class and type at each step. The list is a snapshot, and later
 * changes to the document are not seen.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using AttributeExchangeOffice;
using Interop.AttributeExchangeOffice;

using DocumentFormat.OpenXml.ExtendedProperties;
using DocumentFormat.OpenXml.Office2010.ExcelAc;
using DocumentFormat.OpenXml.Office2010.Excel;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.CustomProperties;

namespace AttributeExchangeOffice
{
    public class ExcelDefinitionIterator : Interop.AttributeExchangeOffice.IAttributeDefinitionIterator
    {
        /// <summary>
        /// list of property definitions
        /// </summary>
        private List<DocumentAttributeDefinition> m_attributeDefinitions;

        // spreadsheet under the hood
        private SpreadsheetDocument m_document;

        // index where we are
        private int m_index;

        /// <summary>
        /// Constructor
        /// </summary>
        public ExcelDefinitionIterator(SpreadsheetDocument document, bool toEnd = false)
        {
            // Starts at the first entry; a null document leaves the list empty and skips
            // Initialize.
            m_index = 0;
            m_document = document;
            m_attributeDefinitions = new List<DocumentAttributeDefinition>();
            if (null != m_document)
            {
                Initialize();
            }

            // End iterators still build the full list, so Compare can test either side's index
            // against this iterator's Count.
            if (toEnd)
                m_index = -1;
        }

        /// <summary>
        /// Initialize our internal structure from the document
        /// </summary>
        private void Initialize()
        {
            // Custom properties are added first, so their indices come before every built-in
            // entry.
            InitCustomDocumentProperties();
            InitBuiltInDocumentProperties();
        }

        private void InitCustomDocumentProperties()
        {
            // Lets read first info we have
            if (null != m_document.CustomFilePropertiesPart)
            {
                DocumentFormat.OpenXml.CustomProperties.Properties properties = m_document.CustomFilePropertiesPart.Properties;
                foreach (CustomDocumentProperty p in properties)
                {
                    // Each custom property becomes one definition, with its attribute type taken
                    // from Utils.GetAttributeType on the property.
                    DocumentAttributeDefinition definition = new DocumentAttributeDefinition(p.Name, "CustProperties", Utils.GetAttributeType(p));
                    m_attributeDefinitions.Add(definition);
                }
            }
        }

        private void InitBuiltInDocumentProperties()
        {
            // The three extended properties are listed whether or not the document holds them.
            // ExcelValueIterator leaves them out for a read-only document without an extended
            // properties part, so the two lists can differ in length.
            m_attributeDefinitions.AddRange(Utils.GetBuiltInPropertyDefinitions());
            m_attributeDefinitions.Add(new DocumentAttributeDefinition("Manager", "BuiltinProperties", AttributeType.AttributeTypeString));
            m_attributeDefinitions.Add(new DocumentAttributeDefinition("HyperlinkBase", "BuiltinProperties", AttributeType.AttributeTypeString));
            m_attributeDefinitions.Add(new DocumentAttributeDefinition("Company", "BuiltinProperties", AttributeType.AttributeTypeString));
        }

        /// <summary>
        /// Move the iterator from one to the next property
        /// </summary>
        public void Next()
        {
            // Moving past the last entry turns the index into -1. With five definitions, Next from
            // index 4 gives 5, which is not below 5, so the iterator becomes End and stays there
            // on later calls.
            if (m_index != -1) // End()
            {
                m_index++;
                if (m_index >= m_attributeDefinitions.Count)
                {
                    m_index = -1; // End()
                }
            }
        }

        /// <summary>
        /// Compare two iterators 
        /// </summary>
        public int Compare(Interop.AttributeExchangeOffice.IAttributeDefinitionIterator iter)
        {
            // Are they equal?
            int equal = 1;
            // Returns 1 for equal and 0 otherwise; a null argument is never equal.
            if (null == iter)
            {
                equal = 0;
            }
            else
            {
                // The cast throws InvalidCastException when the other iterator is a different
                // implementation.
                ExcelDefinitionIterator dpiter = (ExcelDefinitionIterator)iter;
                // Iterators over different documents are never equal, whatever their positions.
                if (!EqualityComparer<SpreadsheetDocument>.Default.Equals(m_document, dpiter.m_document))
                {
                    equal = 0;
                }
                else
                {
                    if (m_index != dpiter.m_index)
                    {
                        // Differing indices compare unequal when either is below this iterator's
                        // Count. For example, Begin at 0 and End at -1 over three entries give 0 <
                        // 3, so 0 is returned; two iterators both at -1 fall through and stay
                        // equal.
                        if (m_index < m_attributeDefinitions.Count || dpiter.m_index < m_attributeDefinitions.Count)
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
            // Reading at End, index -1, throws ArgumentException; GetClassName and GetType use the
            // same guard.
            if (m_index > m_attributeDefinitions.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }

            return m_attributeDefinitions.ElementAt(m_index).Name;
        }

        /// <summary>
        /// Get the parent property type for th current property.
        /// </summary>
        /// <returns></returns>
        public string GetClassName()
        {
            if (m_index > m_attributeDefinitions.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }

            return m_attributeDefinitions.ElementAt(m_index).ClassName;
        }

        /// <summary>
        /// Get type of the current property 
        /// </summary>
        AttributeType IAttributeDefinitionIterator.GetType()
        {
            if (m_index > m_attributeDefinitions.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }

            return m_attributeDefinitions.ElementAt(m_index).Type;
        }

        /// <summary>
        /// Get whether the attribute value is readable 
        /// </summary>
        public int GetIsReadable()
        {
            // Readability depends only on whether a document was supplied, not on the current
            // entry.
            if (null != m_document)
                return 1;
            else
                return 0;
        }

        /// <summary>
        /// Get whether the attribute value is writable
        /// </summary>
        public int GetIsWritable()
        {
            // Returns 1 unless the document is null or was opened read-only. Unlike
            // ExcelValueIterator.GetIsWritable, it does not consult a marked-as-final check.
            if ((null != m_document) 
                && (m_document.FileOpenAccess != FileAccess.Read))
                return 1;
            else
                return 0;
        }
    }
}
