using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Packaging;
using System.Linq;
using AttributeExchangeOffice;
using Interop.AttributeExchangeOffice;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;

using DocumentFormat.OpenXml.CustomProperties;

using DocumentFormat.OpenXml.VariantTypes;


namespace AttributeExchangeOffice
{
    public class AttrExchExcelDoc : Interop.AttributeExchangeOffice.IAttributeExchangeDocument
    {
        // Document that we handles all the communication with
        private SpreadsheetDocument m_document;
        private Stream m_stream;
        /// <summary>
        /// Open the document
        /// </summary>
        public void Open(string filePath, string fileType, int writeAccess)
        {
            // We are already open?
            if (null != m_document)
                throw new System.InvalidOperationException("Document is already open");

            if (null == filePath || String.IsNullOrEmpty(filePath))
                throw new ArgumentNullException();

            if (null == fileType || String.IsNullOrEmpty(fileType))
                throw new ArgumentNullException();

            // Convert access type
            Boolean docWriteAccess = Convert.ToBoolean(writeAccess);

            // Open a document for edit
            try
            {
                if (!docWriteAccess)
                {
                    m_stream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                    m_document = SpreadsheetDocument.Open(m_stream, false);
                }
                else
                {
                    m_stream = new FileStream(filePath, FileMode.Open, FileAccess.ReadWrite, FileShare.Read);
                    m_document = SpreadsheetDocument.Open(m_stream, true);
                }
            }
            catch (Exception e)
            {
                // Close everything we opened
                try
                {
                    if (null != m_document)
                        m_document.Dispose();
                }
                catch (Exception)
                {
                    // Swallow any exception - Nothing we can do to handle them
                }
                try
                {
                    if (null != m_stream)
                        m_stream.Close();
                }
                catch (Exception)
                {
                    // Swallow any exception - Nothing we can do to handle them
                }

                m_document = null;
                m_stream = null;

                // Pass by exception
                throw e;
            }
        }

        /// <summary>
        /// Close the document 
        /// </summary>
        public void Close()
        {
            // Close stream for the document
            try
            {
                // We need to close the streams we opened
                try
                {
                    if (null != m_document)
                        m_document.Dispose();
                }
                catch (Exception e)
                {
                    throw new InvalidDataException("Document contains invalid data", e);
                }
            }
            finally
            {
                m_document = null;
                if (null != m_stream)
                    m_stream.Close();

                m_stream = null;
            }
        }

        /// <summary>
        /// Get an AttributeValueCollection for the document (fail if not open) 
        /// </summary>
        public Interop.AttributeExchangeOffice.IAttributeValueCollection GetAttributeValueCollection()
        {
            if (null == m_document)
                throw new System.InvalidOperationException("Document is not open");

            // We need to create the object and pass the spreadsheet document to it
            return new ExcelValueCollection(m_document);
        }

        /// <summary>
        /// Get an AttributeDefinitionCollection for the document (fail the call if the document is not open) 
        /// </summary>
        public Interop.AttributeExchangeOffice.IAttributeDefinitionCollection GetAttributeDefinitionCollection()
        {
            if (null == m_document)
                throw new System.InvalidOperationException("Document is not open");

            // We need to create the object and pass the spreadsheet document to it
            return new ExcelDefinitionCollection(m_document);
        }

        /// <summary>
        /// Add Attribute to the Document 
        /// className - Only valid value right now is CustProperties
        /// </summary>
        public int AddAttribute(string className, string attribName, AttributeType attribType)
        {
            if (null == m_document)
                throw new System.InvalidOperationException("Document is not open");

            if (FileAccess.Read == m_document.FileOpenAccess)
                throw new System.InvalidOperationException("New attribute cannot be added to ReadOnly document");

            // Only supporting adding attributes to Custom Properties.  
            if (!className.Equals("CustProperties", StringComparison.InvariantCultureIgnoreCase))
            {
                // Doesn't support any
                return 0;
            }

            // Create new property
            CustomDocumentProperty newProperty = new CustomDocumentProperty();
            newProperty.Name = attribName;
            newProperty.FormatId = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}";

            PropertyType propertyType = Utils.GetPropertyTypeByAttributeType(attribType);
            switch (propertyType)
            {
                case PropertyType.Text:
                    newProperty.VTLPWSTR = new VTLPWSTR();
                    break;
                case PropertyType.NumberInteger:
                    newProperty.VTInt32 = new VTInt32();
                    break;
                case PropertyType.DateTime:
                    newProperty.VTFileTime = new VTFileTime();
                    break;
                case PropertyType.YesNo:
                    newProperty.VTBool = new VTBool();
                    break;
                case PropertyType.NumberDouble:
                    newProperty.VTDouble = new VTDouble();
                    break;
            }

            // Does not have any custom properties?
            if (null == m_document.CustomFilePropertiesPart)
            {
                m_document.AddCustomFilePropertiesPart();
                m_document.CustomFilePropertiesPart.Properties = new DocumentFormat.OpenXml.CustomProperties.Properties();
            }

            if (null != m_document.CustomFilePropertiesPart.Properties)
            {
                // remove existing property with same name.
                OpenXmlElement e = m_document.CustomFilePropertiesPart.Properties.Where(p => ((CustomDocumentProperty)p).Name.Value.Equals(newProperty.Name.Value, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault();
                if (null != e)
                {
                    e.Remove();
                }

                // Add new user property
                m_document.CustomFilePropertiesPart.Properties.AppendChild(newProperty);

                // Setup ID for the property
                int propertyId = 2;
                foreach (CustomDocumentProperty prop in m_document.CustomFilePropertiesPart.Properties)
                {
                    prop.PropertyId = propertyId++;
                }
            }

            return 1;
        }
    }
}
