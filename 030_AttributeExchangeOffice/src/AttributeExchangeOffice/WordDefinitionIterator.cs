/*
 * Lists the attribute definitions a Word document offers (name, class name and type) and walks
 * them with a forward iterator. The constructor snapshots the definitions into a list once. Custom
 * properties come first under class CustProperties, then those from
 * Utils.GetBuiltInPropertyDefinitions, then Manager, HyperlinkBase and Company as string
 * built-ins. Next advances an index until it passes the last entry and becomes -1, the position
 * End creates, so callers loop from Begin until Compare against End returns 1.
 */
using DocumentFormat.OpenXml.CustomProperties;
using DocumentFormat.OpenXml.Packaging;
using Interop.AttributeExchangeOffice;
using System;
using System.Collections.Generic;
using System.Linq;

namespace AttributeExchangeOffice
{
    /// <summary>
    /// Summary description for WordDefinitionIterator.
    /// </summary>
    public class WordDefinitionIterator : IAttributeDefinitionIterator
    {
        /// <summary>
        /// A null document yields an empty list. With toEnd the index is set to -1 only after the
        /// list is built, so an end iterator holds the same entries.
        /// </summary>
        public WordDefinitionIterator(WordprocessingDocument document, bool toEnd = false)
        {
            m_index = 0;
            m_document = document;
            m_attributeDefinitions = new List<DocumentAttributeDefinition>();

            if (null != m_document)
            {
                Initialize();
            }

            if (toEnd)
                m_index = -1;
        }

        /// <summary>
        /// The order, custom first and then built-in, is the same order WordValueIterator uses for
        /// its values.
        /// </summary>
        private void Initialize()
        {
            InitCustomDocumentProperties();
            InitBuiltInDocumentProperties();
        }

        private void InitCustomDocumentProperties()
        {
            if (null != m_document.CustomFilePropertiesPart)
            {
                var properties = m_document.CustomFilePropertiesPart.Properties;
                foreach (var data in properties)
                {
                    // Every child of the custom properties part is cast, so an element of another
                    // type throws InvalidCastException and fails the constructor.
                    var property = (CustomDocumentProperty)data;
                    var attribProperty = new DocumentAttributeDefinition(property.Name, "CustProperties", Utils.GetAttributeType(property));
                    m_attributeDefinitions.Add(attribProperty);
                }
            }
        }

        private void InitBuiltInDocumentProperties()
        {
            m_attributeDefinitions.AddRange(Utils.GetBuiltInPropertyDefinitions());
           
            m_attributeDefinitions.Add(new DocumentAttributeDefinition("Manager", "BuiltinProperties", AttributeType.AttributeTypeString));
            m_attributeDefinitions.Add(new DocumentAttributeDefinition("HyperlinkBase", "BuiltinProperties", AttributeType.AttributeTypeString));
            m_attributeDefinitions.Add(new DocumentAttributeDefinition("Company", "BuiltinProperties", AttributeType.AttributeTypeString));
        }

        /// <summary>
        /// Example with three definitions: index 0 goes to 1, then 2, then 3, which reaches Count
        /// and becomes -1. Further calls leave it at -1.
        /// </summary>
        public void Next()
        {
            if (m_index == -1)
                return;

            m_index++;
            if (m_index >= m_attributeDefinitions.Count)
            {
                m_index = -1;
            }
        }

        /// <summary>
        /// Gives 1 for equal indexes on the same document instance and 0 otherwise. A null argument
        /// gives 0, and an iterator of another class throws InvalidCastException at the cast.
        /// Differing indexes count as equal only when both are at or above the list count.
        /// </summary>
        public int Compare(IAttributeDefinitionIterator iter)
        {
            if (null == iter)
                return 0;
            
            var iterator = (WordDefinitionIterator) iter;
            if (!EqualityComparer<WordprocessingDocument>.Default.Equals(m_document, iterator.m_document))
            {
                return 0;
            }

            if (m_index != iterator.m_index)
            {
                if (m_index < m_attributeDefinitions.Count || iterator.m_index < m_attributeDefinitions.Count)
                    return 0;
            }

            return 1;
        }

        public string GetName()
        {
            // The end position -1 throws ArgumentException, so getters must only be called between
            // Begin and End.
            if (m_index > m_attributeDefinitions.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }

            return m_attributeDefinitions.ElementAt(m_index).Name;
        }

        public string GetClassName()
        {
            if (m_index > m_attributeDefinitions.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }

            return m_attributeDefinitions.ElementAt(m_index).ClassName;
        }

        AttributeType IAttributeDefinitionIterator.GetType()
        {
            if (m_index > m_attributeDefinitions.Count || -1 == m_index)
            {
                throw new ArgumentException();
            }

            return m_attributeDefinitions.ElementAt(m_index).Type;
        }

        /// <summary>
        /// Gives 1 whenever a document is attached, whatever it contains.
        /// </summary>
        public int GetIsReadable()
        {
            if (null != m_document)
                return 1;

            return 0;
        }

        /// <summary>
        /// A document opened with FileAccess.Read reports 0, while Write or ReadWrite access
        /// reports 1.
        /// </summary>
        public int GetIsWritable()
        {
            if (null != m_document)
                if (m_document.FileOpenAccess != System.IO.FileAccess.Read)
                    return 1;

            return 0;
        }

        private List<DocumentAttributeDefinition> m_attributeDefinitions;
        private WordprocessingDocument m_document;
        /// <summary>
        /// Current position: 0 to Count - 1 while on an entry, -1 once past the end.
        /// </summary>
        private int m_index;
    }
}
