/*
 * Opens a presentation package through the Open XML SDK over a FileStream kept in m_stream, reads
 * and writes its properties, and closes it. m_document and m_stream are set together in Open and
 * cleared together in Close or when Open fails. Between those calls, the open PresentationDocument
 * is handed to fresh collection objects, which build iterators for reading and setting values.
 * AddAttribute creates or replaces custom properties. Using the document before Open, or opening
 * again without Close, throws InvalidOperationException.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.CustomProperties;
using DocumentFormat.OpenXml.VariantTypes;
using DocumentFormat.OpenXml.ExtendedProperties;
using System.IO;

namespace AttributeExchangeOffice
{
    public class AttrExchPresentationDoc : Interop.AttributeExchangeOffice.IAttributeExchangeDocument
    {
        private PresentationDocument m_document;
        private Stream m_stream;

        public void Open(string filePath, string fileType, int writeAccess)
        {
            // A second Open without an intervening Close is rejected, so one stream is never left
            // orphaned behind another.
            if (null != m_document)
                throw new InvalidOperationException("Document is already open");

            if (String.IsNullOrEmpty(filePath))
                throw new ArgumentNullException();

            if (String.IsNullOrEmpty(fileType))
                throw new ArgumentNullException();

            // Any nonzero writeAccess means writable; 0 means read-only.
            Boolean openWriteable = Convert.ToBoolean(writeAccess);

            try
            {
                if (false == openWriteable)
                {
                    // For read-only access, other processes may keep the file open even for
                    // writing, and the SDK package is opened non-editable.
                    m_stream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                    m_document = PresentationDocument.Open(m_stream, false);
                }
                else
                {
                    // For writable access, other processes may only read while this stream is
                    // open; in both modes FileMode.Open requires the file to exist already.
                    m_stream = new FileStream(filePath, FileMode.Open, FileAccess.ReadWrite, FileShare.Read);
                    m_document = PresentationDocument.Open(m_stream, true);
                }
            }
            catch(Exception e)
            {
                // Each cleanup step has its own try, so a failing Dispose does not stop the stream
                // from being closed.
                try
                {
                    if (null != m_document)
                        m_document.Dispose();
                }
                catch (Exception)
                {
                }

                try
                {
                    if (null != m_stream)
                        m_stream.Close();
                }
                catch (Exception)
                {
                }

                // Clearing both fields lets a later Open pass the already-open check after a
                // failed attempt.
                m_document = null;
                m_stream = null;
                throw e;
            }
        }

        public void Close()
        {
            try
            {
                // The document is disposed before the stream is closed, because disposing an
                // editable package is what writes pending changes into the stream.
                if (null != m_document)
                    m_document.Dispose();
            }
            catch (Exception e)
            {
                // A failure while disposing is reported as invalid data, but the finally block
                // still closes the stream and clears both fields, so a second Close does nothing.
                throw new System.IO.InvalidDataException("Document contains invalid data", e);
            }
            finally
            {
                m_document = null;

                if (null != m_stream)
                    m_stream.Close();
                m_stream = null;
            }
        }

        // Retrieves pointer to the collection of all attribute values for open MS Office document
        public Interop.AttributeExchangeOffice.IAttributeValueCollection GetAttributeValueCollection()
        {
            if (null == m_document)
                throw new InvalidOperationException("Document is not open");

            // Each call builds a new collection; every iterator it makes reads the document when
            // the iterator is constructed.
            return new PresentationValueCollection(m_document);
        }

        // Retrieves pointer to the collection of all attribute definitions for open MS Office document
        public Interop.AttributeExchangeOffice.IAttributeDefinitionCollection GetAttributeDefinitionCollection()
        {
            if (null == m_document)
                throw new InvalidOperationException("Document is not open");

            return new PresentationDefinitionCollection(m_document);
        }

        // Adds attribute value
        public int AddAttribute(string className, string attribName,  Interop.AttributeExchangeOffice.AttributeType attribType)
        {
            if (null == m_document)
                throw new InvalidOperationException("Document is not open");

            // The access the package was opened with decides this, so a document opened with
            // writeAccess 0 can never gain attributes.
            if (FileAccess.Read == m_document.FileOpenAccess)
                throw new InvalidOperationException("New attribute cannot be added to ReadOnly document");

            // Any class other than the custom-property class, matched ignoring case, is silently
            // ignored with a return of 0.
            if (false == className.Equals("CustProperties",StringComparison.InvariantCultureIgnoreCase))
                return 0;

            CustomDocumentProperty newProperty = new CustomDocumentProperty();
            newProperty.Name = attribName;
            newProperty.FormatId = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}";
            // The new property gets one empty typed value element chosen from the mapped type; if
            // the mapping gives none of these five types, no value element is added.
            switch (Utils.GetPropertyTypeByAttributeType(attribType))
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

            // When the part is missing, it is created together with an empty root, so the block
            // below always has a collection to work on.
            if (null == m_document.CustomFilePropertiesPart)
            {
                m_document.AddCustomFilePropertiesPart();
                m_document.CustomFilePropertiesPart.Properties = new DocumentFormat.OpenXml.CustomProperties.Properties();
            }

            if (null != m_document.CustomFilePropertiesPart.Properties)
            {
                // Names are matched ignoring case; an existing property with the same name is
                // removed, so adding it again replaces it with an empty value at the end of the
                // list.
                OpenXmlElement exists = m_document.CustomFilePropertiesPart.Properties.Where(p => ((CustomDocumentProperty)p).Name.Value.Equals(newProperty.Name.Value,StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault();
                if (null != exists)
                {
                    exists.Remove();
                }

                m_document.CustomFilePropertiesPart.Properties.AppendChild(newProperty);
                // After an append or a removal, every property is renumbered consecutively from 2
                // in document order; for example, three properties get ids 2, 3 and 4.
                int pid = 2;
                foreach (OpenXmlElement prop in m_document.CustomFilePropertiesPart.Properties)
                {
                    CustomDocumentProperty cp = (CustomDocumentProperty)prop;
                    cp.PropertyId = pid++;
                }
            }
            return 1;
        }
    }
}
