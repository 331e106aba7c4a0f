using DocumentFormat.OpenXml.Packaging;

namespace AttributeExchangeOffice
{
    public class PresentationValueCollection : Interop.AttributeExchangeOffice.IAttributeValueCollection
    {
        private PresentationDocument m_presentationDocument;

        public PresentationValueCollection(PresentationDocument document)
        {
            m_presentationDocument = document;
        }

        // Returns pointer of the beginning of the collection
        public Interop.AttributeExchangeOffice.IAttributeValueIterator Begin()
        {
            return new PresentationValueIterator(m_presentationDocument, false);
        }

        // Returns pointer of the end of the collection
        public Interop.AttributeExchangeOffice.IAttributeValueIterator End()
        {
            return new PresentationValueIterator(m_presentationDocument, true);
        }
    }
}
