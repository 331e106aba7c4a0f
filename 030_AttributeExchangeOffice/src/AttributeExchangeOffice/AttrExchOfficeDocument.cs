/*
 * Acts as a COM-facing front object for a document: Open matches the MIME type against the
 * word-processing, spreadsheet and presentation lists, creates the matching handler and forwards
 * the open to it. Close, the two collection getters and AddAttribute then pass through to
 * whichever handler is held in m_officeDocument. Because the class interface is set to None, COM
 * clients reach it only through the implemented interface. Callers must Open before asking for
 * collections; until then, or after Close, the getters return null and AddAttribute returns 0.
 */
using System;

namespace AttributeExchangeOffice
{
    // IAttributeExchangeDocument implementation entry point
    [System.Runtime.InteropServices.ClassInterfaceAttribute(
        System.Runtime.InteropServices.ClassInterfaceType.None)]
    [System.Runtime.InteropServices.Guid("315D79D3-EDD6-4E07-86C4-F02023FD1D17")]
    [System.Runtime.InteropServices.ComVisible(true)]
    public class AttrExchOfficeDocument : Interop.AttributeExchangeOffice.IAttributeExchangeDocument
    {
        private Interop.AttributeExchangeOffice.IAttributeExchangeDocument m_officeDocument = null;
        private string m_filePath;
        private int m_writeAccess;
        private string m_fileType;

        public AttrExchOfficeDocument()
        {

        }

        /// <summary>
        /// Close may reach into objects that have already been finalized, so any exception is
        /// swallowed rather than escaping the finalizer.
        /// </summary>
        ~AttrExchOfficeDocument()
        {
            try
            {
                Close();
            }
            catch (Exception)
            {
                // Objects held by the document may already be finalized; nothing more can be done here.
            }
        }

        //Open MS Office document
        public void Open(string filePath, string fileType, int writeAccess)
        {
            // The MIME type is compared case-insensitively with each list in turn, and the first
            // list that contains it decides the handler.
            if (Array.Exists(MimeType.WORDPROCESSING, mime => fileType.Equals(mime, StringComparison.OrdinalIgnoreCase)))
            {
                // The current document is closed only once the new type is recognized; an unknown
                // type throws below and leaves any open document in place.
                Close();
                m_officeDocument = new AttrExchWordDoc();
            }
            else if (Array.Exists(MimeType.SPREADSHEET, mime => fileType.Equals(mime, StringComparison.OrdinalIgnoreCase)))
            {
                Close();
                m_officeDocument = new AttrExchExcelDoc();
            }
            else if (Array.Exists(MimeType.PRESENTATION, mime => fileType.Equals(mime, StringComparison.OrdinalIgnoreCase)))
            {
                Close();
                m_officeDocument = new AttrExchPresentationDoc();
            }
            else
            {
                throw new ArgumentException("Unknown mime type specified");
            }

            // The path, type and access flag are recorded only after the handler's Open has
            // returned without throwing.
            m_officeDocument.Open(filePath, fileType, writeAccess);
            m_filePath = filePath;
            m_fileType = fileType;
            m_writeAccess = writeAccess;

            
        }


        //Close MS Office document
        public void Close()
        {
            if (null != m_officeDocument)
            {
                m_officeDocument.Close();
                m_officeDocument = null;
            }
        }

        //Get attributes default collection of an opened MS Office document
        public Interop.AttributeExchangeOffice.IAttributeValueCollection GetAttributeValueCollection()
        {
            // When nothing is open, this returns null instead of throwing, whereas the
            // presentation handler throws in that case.
            if (null != m_officeDocument)
                return m_officeDocument.GetAttributeValueCollection();
            return null;
        }

        //Get attributes definitions collection of an opened MS Office document
        public Interop.AttributeExchangeOffice.IAttributeDefinitionCollection GetAttributeDefinitionCollection()
        {
            if (null != m_officeDocument)
                return m_officeDocument.GetAttributeDefinitionCollection();
            return null;
        }

        //Adds a new attribute of specified class to an opened document
        public int AddAttribute(string className, string attribName,  Interop.AttributeExchangeOffice.AttributeType attribType)
        {
            // Only the custom-property class, matched ignoring case, is forwarded; any other
            // class, or having no open document, yields 0.
            if (m_officeDocument != null && className.Equals("CustProperties",StringComparison.InvariantCultureIgnoreCase))
                return m_officeDocument.AddAttribute(className, attribName, attribType);
            return 0;
        }
    }    
}
