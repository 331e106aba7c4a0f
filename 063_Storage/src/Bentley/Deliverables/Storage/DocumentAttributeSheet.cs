using System.Collections.Generic;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Common.Support;

namespace Bentley.Deliverables.Storage
{
    /// <summary>
    /// Implements the IDocumentAttributeSheet.
    /// Refer to the Common library for method documentation.
    /// </summary>
    partial class DocumentAttributeSheet : IDocumentAttributeSheet
    {
        private int m_tableId;
        private int m_attributeId;
        private string m_fileName;
        private bool m_diagnosticsMode;
        private bool m_enableDiagnostics;

        // required values are stored in the diagnostics sheet too
        private Dictionary<int, string> m_requiredFieldValues;
        private Dictionary<int, string> m_optionalFieldValues;

        /// <summary>
        /// Diagnostics sheet constructor.
        /// </summary>
        ///
        /// <param name="tableId">The attribute's table</param>
        /// <param name="attributeId">The attribute to create</param>
        private DocumentAttributeSheet(int tableId, int attributeId) : this(tableId, attributeId, null)
        {
            m_diagnosticsMode = true;
        }
        
        /// <summary>
        /// Full argument constructor for external use.
        /// </summary>
        /// <param name="tableId">The table in which to store the attribute</param>
        /// <param name="attributeId">The specific document attribute to create or edit</param>
        /// <param name="fileName">The relative filename of the attribute BCF file (a file in ProjectWise vault)</param>
        public DocumentAttributeSheet(int tableId, int attributeId, string fileName)
        {
            // set diagnostic mode to actual file names in all cases. Diagnostics flag is set to false until initialization is completed.
            m_diagnosticsMode = false;
            m_enableDiagnostics = false;

            m_tableId = tableId;
            m_attributeId = attributeId;
            m_fileName = fileName;
            
            m_diagnosticsMode = (null == fileName);
        }

        /// <summary>
        /// Creates a new attribute sheet in the database.
        /// This function just creates a new attribute entry with the data it has
        /// be sure to set any values before calling this function.
        /// </summary>
        private int TryCreateWithRequiredValuesOnly(int projectId, int documentId)
        {
            DocumentAttributeSheet sheet = new DocumentAttributeSheet(m_tableId, 0);
            sheet.Start();
            foreach (KeyValuePair<int, string> kv in m_requiredFieldValues)
                sheet.SetValue(kv.Key, kv.Value, true);
            return sheet.CreateNew(projectId, documentId);
        }

        private bool TryWriteSingleAttribute(int attributeId, int columnId, string value)
        {
            DocumentAttributeSheet sheet = new DocumentAttributeSheet(m_tableId, attributeId);
            sheet.Start();
            foreach (KeyValuePair<int, string> kv in m_requiredFieldValues)
                sheet.SetValue(kv.Key, kv.Value, true);
            sheet.SetValue(columnId, value, false);
            return sheet.SaveExisting();
        }
        
    }
}
