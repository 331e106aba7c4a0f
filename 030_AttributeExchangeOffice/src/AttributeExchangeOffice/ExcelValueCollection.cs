/*
 * Hands out value iterators over the spreadsheet given at construction. Begin starts at the first
 * value and End at the -1 sentinel. Each call, End included, builds a fresh ExcelValueIterator
 * that snapshots the values and, for a writable document, may add empty extended property
 * elements.
 */
using AttributeExchangeOffice;
using DocumentFormat.OpenXml.Packaging;

namespace AttributeExchangeOffice
{
    public class ExcelValueCollection : Interop.AttributeExchangeOffice.IAttributeValueCollection
    {
        // spreadsheet under the hood
        private SpreadsheetDocument m_spreadsheetDocument;

        /// <summary>
        /// Constructor
        /// </summary>
        public ExcelValueCollection(SpreadsheetDocument document)
        {
            // Save for later
            m_spreadsheetDocument = document;

        }

        public Interop.AttributeExchangeOffice.IAttributeValueIterator Begin()
        {
            return new ExcelValueIterator(m_spreadsheetDocument, false);
        }

        public Interop.AttributeExchangeOffice.IAttributeValueIterator End()
        {
            return new ExcelValueIterator(m_spreadsheetDocument, true);
        }

    }
}
