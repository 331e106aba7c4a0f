/*
 * Lists the attribute definitions of a presentation, built once in the constructor. Custom
 * properties come first in document order, then the built-in definitions from Utils, then Manager,
 * HyperlinkBase and Company. m_index walks this list, and -1 marks the past-the-end position
 * shared with the End iterator. The getters read the entry at m_index, and the read/write flags
 * depend only on whether a document exists and how it was opened.
 */
using DocumentFormat.OpenXml.Packaging;
using System;
using System.Collections.Generic;
using System.Linq;

namespace AttributeExchangeOffice
{
    public class PresentationDefinitionIterator : Interop.AttributeExchangeOffice.IAttributeDefinitionIterator
    {
        private List<DocumentAttributeDefinition> m_attributeDefinitions;
        PresentationDocument m_document;
        /// <summary>
        /// Position in m_attributeDefinitions; 0 is the first entry and -1 means past the end.
        /// </summary>
        private int m_index = 0;

        public PresentationDefinitionIterator(PresentationDocument document, Boolean toEnd = false)
        {
            m_document = document;
            m_attributeDefinitions = new List<DocumentAttributeDefinition>();

            // Without a document the list stays empty, and GetIsReadable and GetIsWritable report
            // 0.
            if (null != m_document)
            {
                Initialize();
            }

            // An End iterator starts at -1, the same value Next leaves after the last entry, so
            // the two compare equal once iteration finishes.
            if (toEnd)
                m_index = -1;
        }

        private void Initialize()
        {
            InitCustomDocumentProperties();
            InitBuiltInDocumentProperties();            
        }

        private void InitCustomDocumentProperties()
        {
            if(null != m_document.CustomFilePropertiesPart)
            {   
                var cstProps = m_document.CustomFilePropertiesPart.Properties;

                // Entries follow the XML order of the custom part; the stored variant element
                // decides the reported type through Utils.
                foreach (var property in cstProps)
                {
                    var attrProperty = (DocumentFormat.OpenXml.CustomProperties.CustomDocumentProperty)property;
                    DocumentAttributeDefinition attribute = new DocumentAttributeDefinition
                        (attrProperty.Name, "CustProperties", Utils.GetAttributeType(attrProperty));
                    this.m_attributeDefinitions.Add(attribute);                    
                }
            }
        }

        private void InitBuiltInDocumentProperties()
        {
            m_attributeDefinitions.AddRange(Utils.GetBuiltInPropertyDefinitions());
            // These three names come from the extended-properties part and use the same name and
            // class strings that the value iterator gives to its entries.
            this.m_attributeDefinitions.Add(new DocumentAttributeDefinition("Manager", "BuiltinProperties", Interop.AttributeExchangeOffice.AttributeType.AttributeTypeString));
            this.m_attributeDefinitions.Add(new DocumentAttributeDefinition("HyperlinkBase", "BuiltinProperties", Interop.AttributeExchangeOffice.AttributeType.AttributeTypeString));
            this.m_attributeDefinitions.Add(new DocumentAttributeDefinition("Company", "BuiltinProperties", Interop.AttributeExchangeOffice.AttributeType.AttributeTypeString));            
        }


        // Navigate to next member of the collection
        public void Next()
        {
            // Once at -1 the index stays there; otherwise, stepping past the last entry sets -1.
            // With 5 entries, index 4 becomes 5 and then -1.
            if (m_index != -1)
            {
                m_index++;
                if (m_index >= m_attributeDefinitions.Count)
                    m_index = -1;

            }

        }

        // Compares current pointer to the pointer contained in the parameter
        public int Compare(Interop.AttributeExchangeOffice.IAttributeDefinitionIterator iter) 
        {
            if (iter == null)
                return 0;
            // An iterator of any other implementing type makes this cast throw
            // InvalidCastException.
            PresentationDefinitionIterator it = (PresentationDefinitionIterator)iter;
            // Iterators over different documents never match.
            if (!EqualityComparer<PresentationDocument>.Default.Equals(m_document, it.m_document))
            {
                return 0;
            }

            // Next never leaves an index at or beyond Count, so when the indexes differ, one of
            // them is below Count and the result is 0. In practice, 1 means same document and same
            // index; for example, after three Next calls on three entries, Begin reaches -1 and
            // matches End.
            if (m_index != it.m_index)
            {
                if(m_index < m_attributeDefinitions.Count || it.m_index < m_attributeDefinitions.Count)
                    return 0;
            }

            return 1;
        }

        // Retrieves name of an attribute, referenced by the pointer
        public string GetName()
        {
            // A past-the-end iterator at -1 is rejected with ArgumentException before the list is
            // read.
            if (m_index > m_attributeDefinitions.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }
            else
            {
                return m_attributeDefinitions.ElementAt(m_index).Name;
            }
        }

        // Retrieves class of an attribute, referenced by the pointer
        // Possible values: BuiltInProperties and CustProperties
        public string GetClassName()
        {
            if (m_index > m_attributeDefinitions.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }
            else
            {
                return m_attributeDefinitions.ElementAt(m_index).ClassName;
            }
        }

        // Retrieves type of an attribute, referenced by the pointer
        Interop.AttributeExchangeOffice.AttributeType Interop.AttributeExchangeOffice.IAttributeDefinitionIterator.GetType()
        {
            if (m_index > m_attributeDefinitions.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }
            else
            {
                return m_attributeDefinitions.ElementAt(m_index).Type;
            }
        }

        // Returns true if document is opened and therefore attribute is readable
        public int GetIsReadable()
        {
            // Readability depends only on having a document, whatever its access.
            if (null != m_document)
                return 1;

            return 0;
        }

        // Returns true if document is opened for write
        public int GetIsWritable()
        {
            // Writable only when the package was opened with read-write access, meaning a nonzero
            // writeAccess in Open.
            if (null != m_document)
                if (m_document.FileOpenAccess != System.IO.FileAccess.Read)
                    return 1;
            return 0;
        }
    }
}
