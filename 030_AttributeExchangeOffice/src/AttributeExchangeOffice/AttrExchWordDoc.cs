/*
 * Wraps a Word document opened through the Open XML SDK behind the attribute-exchange COM
 * interfaces, so a caller can read custom document properties and add new ones. AttrExchWordDoc
 * owns both the file stream and the WordprocessingDocument. Open must succeed before any other
 * call, and Close releases both so the object can be opened again. The two Get methods pass the
 * open document to collection objects that build iterators over it. AddAttribute edits the custom
 * properties part in place.
 */
using DocumentFormat.OpenXml;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.CustomProperties;
using DocumentFormat.OpenXml.VariantTypes;

using System;
using Interop.AttributeExchangeOffice;
using System.IO;
using System.Linq;

namespace AttributeExchangeOffice
{
    public class AttrExchWordDoc : IAttributeExchangeDocument
    {
        /// <summary>
        /// Both fields are null while closed and are set or cleared together, so a non-null
        /// m_document is the open-state test that every other method relies on.
        /// </summary>
        private WordprocessingDocument m_document;
        private Stream m_stream;

        public AttrExchWordDoc()
        {            
        }

        public void Open(string filePath, string fileType, int writeAccess)
        {
            if (null != m_document)			
                throw new System.InvalidOperationException("Document is already open");
            if (string.IsNullOrEmpty(filePath)) 
                throw new System.ArgumentNullException();
            if (string.IsNullOrEmpty(fileType)) 
                throw new System.ArgumentNullException();
            
            // Any nonzero writeAccess opens for writing, so both 1 and -1 mean read-write and only
            // 0 means read-only.
            bool write = Convert.ToBoolean(writeAccess);

            try
            {
                if (!write)
                {
                    // Read-only mode still lets other processes open the same file for reading and
                    // writing.
                    m_stream = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                    m_document = WordprocessingDocument.Open(m_stream, false);
                }
                else
                {
                    // Read-write mode lets other processes only read the file while it is held
                    // here.
                    m_stream = new FileStream(filePath, FileMode.Open, FileAccess.ReadWrite, FileShare.Read);
                    m_document = WordprocessingDocument.Open(m_stream, true);
                }
            }
            catch (Exception error)
            {
                // Cleanup errors are swallowed so that the opening error is the one rethrown, and
                // both fields are reset so that a retry is not refused as already open.
                try
                {
                    if (null != m_document)
                        m_document.Dispose();
                }
                catch (Exception ) { }
                try
                {
                    if (null != m_stream)
                        m_stream.Close();
                }
                catch (Exception ) { }
                m_document = null;
                m_stream = null;

                throw error;
            }
        }

        /// <summary>
        /// Disposing an editable document saves its changes into the stream, so a failure there is
        /// rethrown as InvalidDataException. The finally block still closes the stream and clears
        /// both fields, so the object always ends up closed. With nothing open, the call does
        /// nothing.
        /// </summary>
        public void Close()
        {
            try
            {                
                if (null != m_document)
                    m_document.Dispose();                 
            }
            catch (Exception error)
            {
                throw new System.IO.InvalidDataException("Document contains invalid data", error);
            }
            finally
            {
                m_document = null;
                if (null != m_stream)
                    m_stream.Close();
                m_stream = null;
            }
        }

        public IAttributeValueCollection GetAttributeValueCollection()
        {
            if (null == m_document)
                throw new InvalidOperationException("Document is not open");

            return new WordValueCollection(m_document);
        }
        
        public IAttributeDefinitionCollection GetAttributeDefinitionCollection()
        {
            if (null == m_document)
                throw new InvalidOperationException("Document is not open");

            return new WordDefinitionCollection(m_document);
        }

        /// <summary>
        /// Returns BOOL.FALSE when the class is anything but CustProperties, compared ignoring
        /// case, and returns BOOL.TRUE once the property is stored. Throws if the document is
        /// closed or was opened read-only.
        /// </summary>
        public int AddAttribute(string className, string attribName, AttributeType attribType)
        {        
            if (null == m_document)
                throw new InvalidOperationException("Document is not open");

            if (FileAccess.Read == m_document.FileOpenAccess)
                throw new System.InvalidOperationException("New attribute cannot be added to ReadOnly document");

            if (!className.Equals(PropertyClass.CUSTOM_PROPERTIES, StringComparison.InvariantCultureIgnoreCase))
                // attribute class is not supported, returning adding attribute failure - index is set 0
                return BOOL.FALSE;

            CustomDocumentProperty newProperty = new CustomDocumentProperty();

            // default empty value
            newProperty.Name = attribName;
            newProperty.FormatId = PropertyClass.CUSTOM_PROPERTIES_FORMAT;

            // Only the variant element matching the mapped PropertyType is created, and it is left
            // without content, so the new property starts out with an empty value.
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

            // A document with no custom properties first gets a new part with an empty Properties
            // root, so the lookup and append below have a parent.
            if (null == m_document.CustomFilePropertiesPart)
            {
                m_document.AddCustomFilePropertiesPart();
                m_document.CustomFilePropertiesPart.Properties = new Properties();
            }
            if (null != m_document.CustomFilePropertiesPart.Properties)
            {
                // Get a reference to the custom properties part.
                CustomFilePropertiesPart customPropertiesPart = m_document.CustomFilePropertiesPart;

                // Remove same property if already exist
                var existingProperty =
                    customPropertiesPart.Properties.Where(
                        p => ((CustomDocumentProperty)p).Name.Value.Equals(newProperty.Name.Value, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault();
                // Names are matched ignoring case, so adding "Title" when "TITLE" already exists
                // replaces it. The replacement is appended at the end, not at the old position.
                if (null != existingProperty)
                {
                    existingProperty.Remove();
                }

                // Add to end of collection
                customPropertiesPart.Properties.AppendChild(newProperty);

                // added PID PID_FIRST_USEABLE(2), reserved 0, 1, to any new property.
                int propertyId = 2;
                // Ids are reassigned in document order after every add. For example, two existing
                // properties plus the new one become 2, 3 and 4, so an id seen earlier may change.
                foreach (CustomDocumentProperty property in customPropertiesPart.Properties)
                {
                    property.PropertyId = propertyId++;
                }
            }

            return BOOL.TRUE;
        }
    }

    // Microsoft Word document Interop implementation for IAttributeValueCollection
    public class WordValueCollection : IAttributeValueCollection
    {
        /// <summary>
        /// Holds the document passed in by AttrExchWordDoc and never opens or disposes it. Begin
        /// and End each build a new iterator over it.
        /// </summary>
        private WordprocessingDocument m_wordDocument;

        public WordValueCollection(WordprocessingDocument document)
        {
            m_wordDocument = document;
        }

        public IAttributeValueIterator Begin()
        {
            return new WordValueIterator(m_wordDocument, false);
        }

        public IAttributeValueIterator End()
        {
            return new WordValueIterator(m_wordDocument, true);
        }
    }
    
    /// <summary>
    /// AddAttribute accepts only CUSTOM_PROPERTIES as a class name, and it stores
    /// CUSTOM_PROPERTIES_FORMAT as the FormatId of each property it creates.
    /// </summary>
    public static class PropertyClass
    {
        public const string CUSTOM_PROPERTIES = "CustProperties";
        public const string CUSTOM_PROPERTIES_FORMAT = "{D5CDD505-2E9C-101B-9397-08002B2CF9AE}";
        public const string BUILT_IN_PROPERTIES = "BuiltinProperties";
    }

    /// <summary>
    /// Integer truth values used as COM return codes, as AddAttribute returns them.
    /// </summary>
    public static class BOOL
    {
        public const int FALSE = 0;
        public const int TRUE = 1;
    }

    /// <summary>
    /// Selects which Open XML variant element a property gets. The numbering differs from
    /// AttributeType's (Text is 1, while 1 there is AttributeTypeDate), so conversion goes through
    /// Utils and not through a cast.
    /// </summary>
    public enum PropertyType
    {        
        YesNo = 0,   // for bool
        Text = 1,     // for string
        DateTime = 2,  // for date
        NumberInteger = 3, // long, int
        NumberDouble = 4   // float, double
    }
}
