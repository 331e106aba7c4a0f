using System;
using System.IO;

using DmsApi.Interfaces;

namespace DmsApi.Storage
{
    /// <summary>
    /// Document class. Every referenced/satellite document in one instance of connected document should be an instance of this class. 
    /// </summary>
    public class DmsDocument : IDisposable
    {
        internal IDmsProvider DMS { get; set; }
        internal DocumentStorage Storage { get; set; }
        internal bool IsStorageDocument { get; set; }
        public bool IsReadOnly { get; internal set; }
        public DmsDocument SetMasterDocument { get; internal set; }

        internal DmsDocument() //Can't be created directly, only through Storage class
        {
        }

        public IntPtr AppID { get; set; }

        /// <summary>
        /// Full path to the document in local workdir
        /// </summary>
        public virtual string WorkDirFilePath { get; internal set; }

        /// <summary>
        /// Full path to the document in application
        /// </summary>
        public virtual string ApplicationFilePath
        {
            get
            {
                return WorkDirFilePath;
            }
            protected set
            {
                WorkDirFilePath = value;
            }
        }
        /// <summary>
        /// Name of the document in workdir
        /// </summary>
        public virtual string FileName { get { return System.IO.Path.GetFileName(WorkDirFilePath); } }

        /// <summary>
        /// Get relative path of current document to the master document
        /// </summary>
        public virtual string RelativePathToMaster
        {
            get
            {
                if (SetMasterDocument == null) return null;
                return DMS.RelativePathToDocument(SetMasterDocument.OdmaId, OdmaId);
            }
        }

        /// <summary>
        /// OdmaId of the document
        /// </summary>
        public string OdmaId { get; internal set; }

        private References _references;
        /// <summary>
        /// All references of the document
        /// </summary>
        public References References { get { if (_references == null) _references = new References() { MasterDocument = this }; return _references; } }

        private Satellites satellites;
        /// <summary>
        /// All satellites of the document
        /// </summary>
        public Satellites Satellites { get { if (satellites == null) satellites = new Satellites() { MasterDocument = this }; return satellites; } }

        private Attributes attributes;
        /// <summary>
        /// Access to documents attributes
        /// </summary>
        public Attributes Attributes
        {
            get
            {
                if (attributes == null) attributes = new Attributes() { MasterDocument = this, Mapping = DMS.Attributes.DefaultMapping };
                return attributes;
            }
        }

        /// <summary>
        /// Moniker of the documents (e.g. DATASOURCE/PROJECTDOCS/DGN/APITEST:seed) for current connected user
        /// </summary>
        public virtual string Moniker
        {
            get { return DMS.DocumentInfo.GetMoniker(OdmaId); }
        }

        /// <summary>
        /// Current folder of the document
        /// </summary>
        public virtual Folder Folder
        {
            get { return new Folder(DMS.DocumentInfo.GetParentFolder(OdmaId), DMS); }
        }

        /// <summary>
        /// Combination of DocumentStates flags
        /// </summary>
        public virtual DocumentStates State
        {
            get { return DMS.DocumentInfo.GetState(OdmaId); }
        }

        /// <summary>
        /// True if documents checked out by current user
        /// </summary>
        public virtual bool IsWritable
        {
            get { return DMS.DocumentInfo.GetIsWritable(OdmaId); }
        }

        /// <summary>
        /// Mime type of the document
        /// </summary>
        public virtual string MimeType
        {
            get { return DMS.DocumentInfo.GetMimeType(OdmaId); }
        }

        /// <summary>
        /// Description
        /// </summary>
        public virtual string Description
        {
            get { return DMS.DocumentInfo.GetDescription(OdmaId); }
        }

        /// <summary>
        /// Version string of the document
        /// </summary>
        public virtual string Version
        {
            get { return DMS.DocumentInfo.GetVersion(OdmaId); }
        }

        /// <summary>
        /// Current version of the document as a number
        /// </summary>
        public virtual Int64 VersionNum
        {
            get { return DMS.DocumentInfo.GetVersionNum(OdmaId); }
        }

        /// <summary>
        /// Modification time of the document
        /// </summary>
        public virtual DateTime UpdateTime
        {
            get { return DMS.DocumentInfo.GetUpdateTime(OdmaId); }
        }

        /// <summary>
        /// Last user that checked out/freed/acquired lock documnet
        /// </summary>
        public virtual string LastCheckedoutBy
        {
            get { return DMS.DocumentInfo.GetLastCheckedoutBy(OdmaId); }
        }

        /// <summary>
        /// OdmaId of the original document
        /// </summary>
        public virtual string OriginalDocOdmaid
        {
            get { return DMS.DocumentInfo.GetOriginalDocument(OdmaId); }
        }

        /// <summary>
        /// Locks the document for writing
        /// </summary>
        /// <returns></returns>
        public virtual bool Lock()
        {
            if (DMS.Document.Lock(OdmaId))
            {
                IsReadOnly = false;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Releases lock of of the document
        /// </summary>
        /// <returns></returns>
        public virtual bool Unlock()
        {
            return Unlock(true);
        }

        /// <summary>
        /// Releases lock of of the document
        /// </summary>
        /// <param name="silent"></param>
        /// <returns></returns>
        public virtual bool Unlock(bool silent)
        {
            if (DMS.Document.UnLock(OdmaId, silent))
            {
                IsReadOnly = true;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Updates the document on the server
        /// </summary>
        /// <returns></returns>
        public virtual bool UpdateServerCopy()
        {
            return DMS.Document.UpdateServerCopy(OdmaId);
        }

        /// <summary>
        /// Deletes the document
        /// </summary>
        /// <returns></returns>
        public virtual bool Purge()
        {
            return DMS.Document.Purge(OdmaId);
        }

        /// <summary>
        /// Frees the document
        /// </summary>
        /// <returns></returns>
        public virtual bool Free()
        {
            if (DMS.Document.Free(OdmaId))
            {
                IsReadOnly = true;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Save checked out document and leave it checked out
        /// </summary>
        /// <returns></returns>
        public bool SaveLocally()
        {
            return DMS.Document.SaveLocally(OdmaId);
        }

        /// <summary>
        /// Updates local copy of the document.
        /// </summary>
        /// <returns></returns>
        public virtual bool UpdateLocalCopy()
        {
            return UpdateLocalCopy(UpdateDocumentFlags.Default);
        }

        /// <summary>
        /// Updates local copy of the document.
        /// </summary>
        /// <returns></returns>
        public virtual bool UpdateLocalCopy(UpdateDocumentFlags flags)
        {
            string path;
            if (DMS.Document.UpdateLocalCopy(OdmaId, flags, out path))
            {
                WorkDirFilePath = path;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Checks if the file of the document in the workdir is locked by other process (e.g. application)
        /// </summary>
        public bool IsLocalFileLocked
        {
            get
            {
                if (File.Exists(WorkDirFilePath))
                {
                    try
                    {
                        FileStream fs = File.Open(WorkDirFilePath, FileMode.Open, FileAccess.Write, FileShare.None);
                        if (fs != null)
                        {
                            fs.Close();
                            return false;
                        }
                    }
                    catch
                    {
                    }
                }
                return true;
            }
        }

        /// <summary>
        /// Closes in default mode
        /// </summary>
        /// <returns></returns>
        public virtual bool Close()
        {
            return Close(CloseDocumentMode.Default);
        }

        /// <summary>
        /// Closes the document
        /// </summary>
        /// <param name="closeMode"></param>
        /// <returns></returns>
        public virtual bool Close(CloseDocumentMode closeMode)
        {
            if (IsStorageDocument)
            {
                Dispose();
                return Storage.Close(this, closeMode);
            }
            return DMS.Document.Close(OdmaId, closeMode);
        }

        private DmsDocument OpenNewDocumentByThisDocument(string newDocumentOdmaid)
        {
            DmsDocument newDoc;
            if (IsStorageDocument) newDoc = Storage.Open(newDocumentOdmaid, OpenDocumentMode.ReadWrite);
            else if (Storage != null) newDoc = Storage.OpenDetached(newDocumentOdmaid, OpenDocumentMode.ReadWrite);
            else newDoc = FromOdmaid(DMS, newDocumentOdmaid);
            if (newDoc == null) return null;
            if (References.Initialised) newDoc.References.Initialise();
            if (Satellites.Initialised) newDoc.Satellites.Initialise();
            return newDoc;
        }

        /// <summary>
        /// Opens another instance of this document
        /// </summary>
        /// <returns></returns>
        public virtual DmsDocument OpenAsAnotherDocument()
        {
            return OpenNewDocumentByThisDocument(OdmaId);
        }

        /// <summary>
        /// Saves current document as another document into specified folder under new name
        /// </summary>
        /// <param name="folder"></param>
        /// <param name="name"></param>
        /// <returns></returns>
        public DmsDocument SaveAs(Folder folder, string name)
        {
            return SaveAs(folder.OdmaId, name);
        }

        /// <summary>
        /// Saves current document as another document into specified folder under new name
        /// </summary>
        /// <param name="folderOdmaid"></param>
        /// <param name="name"></param>
        /// <returns></returns>
        public virtual DmsDocument SaveAs(string folderOdmaid, string name)
        {

            string newDocOdmaid = DMS.Document.SaveAs(OdmaId, folderOdmaid, name);
            return OpenNewDocumentByThisDocument(newDocOdmaid);
        }

        #region IDisposible implementation
        protected virtual void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (_references != null) _references.Dispose();
                if (satellites != null) satellites.Dispose();
            }
        }

        ~DmsDocument()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion /IDisposible implementation

        /// <summary>
        /// Adds audit record to the audit trail of the document
        /// </summary>
        /// <param name="record"></param>
        /// <returns></returns>
        public bool AddAuditRecord(string record)
        {
            return DMS.Document.AddAuditRecord(OdmaId, record);
        }

        /// <summary>
        /// Connection containing the document
        /// </summary>
        public IConnection Connection { get { return DMS.GetConnectionByDocument(OdmaId); } }

        /// <summary>
        /// Creates new instance of the DmsDocument class from OdmaId and Provider
        /// </summary>
        /// <param name="provider"></param>
        /// <param name="odmaId"></param>
        /// <returns></returns>
        public static DmsDocument FromOdmaid(IDmsProvider provider, string odmaId)
        {
            string path = provider.PathFromOdmaId(odmaId);
            if (string.IsNullOrEmpty(path)) return null;
            return new DmsDocument() { WorkDirFilePath = path, OdmaId = odmaId, DMS = provider };
        }

        /// <summary>
        /// Creates new instance of the DmsDocument class from WorkDirFilePath and Provider
        /// </summary>
        /// <param name="provider"></param>
        /// <param name="path"></param>
        /// <returns></returns>
        public static DmsDocument FromWorkdirPath(IDmsProvider provider, string path)
        {
            string odmaId = provider.OdmaIdFromPath(path);
            if (string.IsNullOrEmpty(odmaId)) return null;
            return FromOdmaid(provider, odmaId);
        }
    }
}
