/*
 * Exposes a WordprocessingDocument's attribute definitions as a collection with begin and end
 * iterators. Begin yields a WordDefinitionIterator at the first definition, and End yields one
 * already at the past-the-end position -1. Each call builds a fresh iterator over the same
 * document.
 */
using DocumentFormat.OpenXml.Packaging;
using Interop.AttributeExchangeOffice;

namespace AttributeExchangeOffice
{    /// <summary>
     /// Summary description for WordDefinitionCollection.
     /// </summary>
    public class WordDefinitionCollection : IAttributeDefinitionCollection
    {
        public WordDefinitionCollection(WordprocessingDocument document)
        {
            m_wordDocument = document;
        }

        public IAttributeDefinitionIterator Begin()
        {
            return new WordDefinitionIterator(m_wordDocument);
        }

        public IAttributeDefinitionIterator End()
        {
            return new WordDefinitionIterator(m_wordDocument, true);
        }

        private WordprocessingDocument m_wordDocument;
    }
}
