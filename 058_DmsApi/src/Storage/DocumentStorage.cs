using System;
using System.IO;
using System.Reflection;
using DmsApi.Interfaces;
using System.Collections.Generic;

namespace DmsApi.Storage
{
    /// <summary>
    /// Main storage, base class and factory for every DmsDocument in connection
    /// </summary>
    public class DocumentStorage : IDisposable
    {
        internal IDmsProvider DMS;
        List<DmsDocument> m_openedDocuments;

        Type m_documentType;
        /// <summary>
        /// Constructs storage without type of DmsDocument (DmsDocument is a base type for stored documents by default)
        /// </summary>
        public DocumentStorage(IDmsProvider provider)
        {
            DMS = provider;
            m_openedDocuments = new List<DmsDocument>();
        }

        /// <summary>
        /// Constructs document storage with the specified DmsDocument type as a base type for stored documents
        /// </summary>
        /// <param name="provider"></param>
        /// <param name="documentType"></param>
        public DocumentStorage(IDmsProvider provider, Type documentType)
        {
            DMS = provider;
            m_documentType = documentType;
            m_openedDocuments = new List<DmsDocument>();
        }

        /// <summary>
        /// Destructor
        /// </summary>
        ~DocumentStorage()
        {
            Dispose(false);
        }

        /// <summary>
        /// Creates new instance of the DmsDocumet. Used inside to make sure that all documents in storage will be the same type and instiantiated same way.
        /// </summary>
        /// <returns></returns>
        DmsDocument CreateDocumentInstance()
        {
            DmsDocument document = new DmsDocument();
            if (null != m_documentType)
            {
                ConstructorInfo constr = m_documentType.GetConstructor(new Type[] { });
                if (constr != null)
                {
                    document = (DmsDocument)constr.Invoke(new object[] { });
                    
                }
            }
            document.Storage = this;
            document.DMS = DMS;
            return document;
        }

        /// <summary>
        /// Opens document from the specified DMS path, the document becomes parent storage document.
        /// </summary>
        /// <param name="documentPath"></param>
        /// <param name="mode"></param>
        /// <returns></returns>
        public DmsDocument OpenByPath(string documentPath, OpenDocumentMode mode)
        {
            string odmaid = DMS.OdmaIdFromPath(documentPath);
            if (string.IsNullOrEmpty(odmaid)) return null;
            return Open(odmaid, mode);
        }

        /// <summary>
        /// Open the document from the DMS, the document becomes parent storage document.
        /// </summary>
        /// <param name="documentOdmaid"></param>
        /// <param name="mode"></param>
        /// <returns></returns>
        public DmsDocument Open(string documentOdmaid, OpenDocumentMode mode)
        {
            string path;
            bool isReadonly;

            if ((mode & OpenDocumentMode.NoFetchIfOpened) == OpenDocumentMode.NoFetchIfOpened && (mode & OpenDocumentMode.RefreshCopy) != OpenDocumentMode.RefreshCopy)
            {
                DmsDocument openedDoc = GetByOdmaid(documentOdmaid);
                if (openedDoc != null && (!openedDoc.IsReadOnly || (mode & OpenDocumentMode.ReadOnly) == OpenDocumentMode.ReadOnly))
                {
                    DmsDocument doc = CreateDocumentInstance();
                    doc.OdmaId = documentOdmaid;
                    doc.WorkDirFilePath = openedDoc.WorkDirFilePath;
                    doc.IsStorageDocument = true;
                    doc.IsReadOnly = (mode & OpenDocumentMode.ReadOnly) == OpenDocumentMode.ReadOnly;
                    DMS.Document.IncrementDocLockCounter(documentOdmaid);
                    m_openedDocuments.Add(doc);
                    return doc;
                }
            }
            if (DMS.Document.Open(documentOdmaid, mode, out path, out isReadonly))
            {
                DmsDocument doc = CreateDocumentInstance();
                doc.OdmaId = documentOdmaid;
                doc.WorkDirFilePath = path;
                doc.IsStorageDocument = true;
                doc.IsReadOnly = isReadonly;
                m_openedDocuments.Add(doc);
                return doc;
            }
            return null;
        }

        /// <summary>
        /// Opens document from the specified DMS path, the document is not a parent storage document.
        /// </summary>
        /// <param name="documentPath"></param>
        /// <returns></returns>
        public DmsDocument OpenDetchedByPath(string documentPath)
        {
            return OpenDetachedByPath(documentPath, OpenDocumentMode.ReadOnly);
        }
        public DmsDocument OpenDetachedByPath(string documentPath, OpenDocumentMode mode)
        {
            string odmaid = DMS.OdmaIdFromPath(documentPath);
            if (string.IsNullOrEmpty(odmaid)) return null;
            return OpenDetached(odmaid, mode);
        }

        public DmsDocument OpenDetached(string documentOdmaid)
        {
            return OpenDetached(documentOdmaid, OpenDocumentMode.ReadOnly);
        }
        /// <summary>
        /// Opens document from the DMS, the document is not a parent storage document.
        /// </summary>
        /// <param name="documentOdmaid"></param>
        /// <returns></returns>
        public DmsDocument OpenDetached(string documentOdmaid, OpenDocumentMode mode)
        {
            if (mode == OpenDocumentMode.NoFetchIfOpened)
            {
                return null;
            }
            string path;
            bool isReadOnly;
            if (DMS.Document.Open(documentOdmaid, mode, out path, out isReadOnly))
            {
                DmsDocument doc = CreateDocumentInstance();
                doc.OdmaId = documentOdmaid;
                doc.WorkDirFilePath = path;
                doc.DMS = DMS;
                doc.IsReadOnly = isReadOnly;
                return doc;
            }
            return null;
        }

        /// <summary>
        /// Creates new document
        /// </summary>
        /// <param name="folder"></param>
        /// <param name="name"></param>
        /// <param name="filename"></param>
        /// <returns></returns>
        public DmsDocument CreateDocumentDetached(Folder folder, string name, string filename, string description)
        {
            string path = filename;
            string odmaId = DMS.Document.Create(folder, name, ref path, description);
            if (string.IsNullOrEmpty(odmaId)) return null;
            DmsDocument doc = CreateDocumentInstance();
            doc.OdmaId = odmaId;
            doc.WorkDirFilePath = path;
            doc.DMS = DMS;
            return doc;
        }

        /// <summary>
        /// Creates new document
        /// </summary>
        /// <param name="folder"></param>
        /// <param name="name"></param>
        /// <param name="filename"></param>
        /// <returns></returns>
        public DmsDocument CreateDocument(Folder folder, string name, string filename, string description)
        {
            DmsDocument doc = CreateDocumentDetached(folder, name, filename, description);
            if (doc == null) return null;
            doc.IsStorageDocument = true;
            m_openedDocuments.Add(doc);
            return doc;
        }

        /// <summary>
        /// Creates new document
        /// </summary>
        /// <param name="folder"></param>
        /// <param name="name"></param>
        /// <param name="filename"></param>
        /// <returns></returns>
        public DmsDocument CreateDocument(Folder folder, string name, string filename)
        {
            return CreateDocument(folder, name, filename, "");
        }

        /// <summary>
        /// Imports new document
        /// </summary>
        /// <param name="folder"></param>
        /// <param name="filename"></param>
        /// <param name="description"></param>
        /// <returns></returns>
        public DmsDocument ImportDocumentDetached(Folder folder, string filename, string description)
        {
            DmsDocument doc = CreateDocumentDetached(folder, Path.GetFileName(filename), Path.GetFileName(filename), description);
            if (doc == null) return null;
            File.Copy(filename, doc.WorkDirFilePath, true);
            return doc;
        }

        /// <summary>
        /// Imports new document
        /// </summary>
        /// <param name="folder"></param>
        /// <param name="filename"></param>
        /// <returns></returns>
        public DmsDocument ImportDocumentDetached(Folder folder, string filename)
        {
            return ImportDocumentDetached(folder, filename, "");
        }

        /// <summary>
        /// Adds document to the storage, used to ensure current storage controls provided document
        /// </summary>
        /// <param name="document"></param>
        /// <returns></returns>
        public bool AddDocument(DmsDocument document)
        {
            if (document.Storage != null) return false;
            document.Storage = this;
            m_openedDocuments.Add(document);
            return true;
        }

        /// <summary>
        /// Gets instance of the document from the storage by local path
        /// </summary>
        /// <param name="path"></param>
        /// <returns></returns>
        public DmsDocument GetByPath(string path)
        {
            foreach (DmsDocument doc in m_openedDocuments) if (doc.WorkDirFilePath.ToLower() == path.ToLower()) return doc;
            return null;
        }

        /// <summary>
        /// Gets instance of the document from the storage by OdmaId
        /// </summary>
        /// <param name="odmaid"></param>
        /// <returns></returns>
        public DmsDocument GetByOdmaid(string odmaid)
        {
            foreach (DmsDocument doc in m_openedDocuments) if (doc.OdmaId == odmaid) return doc;
            return null;
        }

        public DmsDocument GetById(IntPtr id)
        {
            foreach (DmsDocument doc in m_openedDocuments) if (doc.AppID == id) return doc;
            return null;
        }

        public DmsDocument this[IntPtr id]
        {
            get { return GetById(id); }
        }

        public List<DmsDocument> OpenedDocuments
        {
            get { return new List<DmsDocument>(m_openedDocuments); }
        }

        /// <summary>
        /// Returns only opened root documents (not referenced/seatellited)
        /// </summary>
        public List<DmsDocument> OpenedRootDocuments
        {
            get
            {
                List<DmsDocument> result = new List<DmsDocument>();
                foreach (DmsDocument doc in m_openedDocuments) if (doc.SetMasterDocument == null) result.Add(doc);
                return result;
            }
        }

        internal bool Close(DmsDocument document, CloseDocumentMode closeMode)
        {
            if (!m_openedDocuments.Contains(document)) return false;
            m_openedDocuments.Remove(document);
            if (IsDocumentUsed(document.OdmaId)) closeMode |= CloseDocumentMode.ForceLeaveCopy;
            if (DMS.Document.Close(document.OdmaId, closeMode))
            {
                return true;
            }
            return false;
        }

        #region IDisposible implementation

        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                foreach (DmsDocument doc in m_openedDocuments.ToArray()) Close(doc, CloseDocumentMode.Default);
                m_openedDocuments.Clear();
            }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion /IDisposible implementation

        /// <summary>
        /// Checks in storage if the document is used as reference in another document or opened by app as stand-alone document
        /// </summary>
        /// <param name="odmaid"></param>
        /// <returns></returns>
        public bool IsDocumentUsed(string odmaid)
        {
            if (GetByOdmaid(odmaid) != null) return true;
            foreach (DmsDocument doc in m_openedDocuments)
            {
                if (doc.References.Documents.ContainsKey(odmaid)) return true;
                if (doc.Satellites.Documents.ContainsKey(odmaid)) return true;
            }
            return false;
        }

        public bool DeleteDocument(DmsDocument doc)
        {
            if (m_openedDocuments.Contains(doc)) Close(doc, CloseDocumentMode.Default);
            return DMS.Document.Delete(doc.OdmaId);
        }
    }
}
