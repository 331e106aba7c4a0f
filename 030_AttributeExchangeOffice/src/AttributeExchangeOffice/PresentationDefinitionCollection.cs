/*
 * Wraps an open presentation and hands out definition iterators: Begin yields one at the first
 * entry and End yields the past-the-end marker. Each call builds a new iterator with its own list,
 * so a caller steps with Next until Compare against End returns 1.
 */
using DocumentFormat.OpenXml.Packaging;

namespace AttributeExchangeOffice
{
    public class PresentationDefinitionCollection : Interop.AttributeExchangeOffice.IAttributeDefinitionCollection
    {
        private PresentationDocument m_presentationDocument;

        public PresentationDefinitionCollection(PresentationDocument document)
        {
            m_presentationDocument = document;
        }

        // Returns pointer of the beginning of the collection
        public Interop.AttributeExchangeOffice.IAttributeDefinitionIterator Begin()
        {
            return new PresentationDefinitionIterator(m_presentationDocument, false);
        }

        // Returns pointer of the end of the collection
        public Interop.AttributeExchangeOffice.IAttributeDefinitionIterator End()
        {
            return new PresentationDefinitionIterator(m_presentationDocument, true);
        }

    }
}
