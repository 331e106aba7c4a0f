/*
 * Hands out definition iterators over the spreadsheet given at construction. Begin starts at the
 * first definition and End sits at the -1 sentinel. Each call, End included, builds a fresh
 * ExcelDefinitionIterator with its own snapshot, so properties added later show up only in
 * iterators created afterwards.
 */
using AttributeExchangeOffice;
using DocumentFormat.OpenXml.Packaging;

namespace AttributeExchangeOffice
{
    public class ExcelDefinitionCollection : Interop.AttributeExchangeOffice.IAttributeDefinitionCollection
    {
        // spreadsheet under the hood
        private SpreadsheetDocument m_spreadsheetDocument;

        /// <summary>
        /// Constructor
        /// </summary>
        public ExcelDefinitionCollection(SpreadsheetDocument document)
        {
            // Save for later
            m_spreadsheetDocument = document;

        }

        public Interop.AttributeExchangeOffice.IAttributeDefinitionIterator Begin()
        {
            return new ExcelDefinitionIterator(m_spreadsheetDocument, false);
        }

        public Interop.AttributeExchangeOffice.IAttributeDefinitionIterator End()
        {
            return new ExcelDefinitionIterator(m_spreadsheetDocument, true);
        }

    }
}
