using DS.Forms;
using System;
using System.IO;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Threading;

namespace DS
{
    #region Document Interface & variables

    /// <summary>
    /// Describes a single document
    /// 
    /// remote document - stored on dms
    /// local document - stored in application controlled folder
    /// </summary>
    [Serializable]
    public class DsDocument : IDisposable
    {
        /// <summary>
        /// task manager document events
        /// </summary>
        public delegate void LocalCopySavingToCentralEventHandler(DsDocument localcopy, DsDocument centralfile);
        public delegate void ReloadLatestEventHandler(object sender, EventArgs e);
        internal delegate void SaveToCentralEventHandler(object sender, EventArgs e);
        public delegate void WorksharedFileChangedEventHandler(DsDocument oChangedDoc);
        public delegate void WorksharedFileLockedEventHandler(DsDocument oChangedDoc, bool bIsLocked);

        // document data
        private long m_lDocID;
        private bool m_bIsReadOnly;
        private bool m_bIsWritable;
        private bool m_bIsWritableChecked;
        private bool m_bIsNew;
        private bool m_bDisposed;
        private PWIntegratorNet.PWProvider m_pProvider;
        private DelayedCheckinPerformer m_oDelayedCheckinPerformer;
        private bool m_bPermissionsCheckinThreadStarted;
        private bool m_bPermissionFilesWerentCheckedIn;
        private bool m_bIsResolveLinksDialogShownOnOpen;
        private bool m_bDelayCheckIn;
        private DsDocument m_CentralFile;
        private bool m_bDisposingStarted;
        private bool m_centralFileCheckinScheduled;
        private List<RefInfo> m_InitialReferenceSet;
        private IntPtr m_pAppID = IntPtr.Zero;
        private string m_sAppFilePath = "";
        private string m_sWorkDirFilePath = "";
        private string m_sDocumentODMAId = "";
        private string m_sServerMoniker = "";
        private bool m_bIsRemote = true;
        private DocType m_eDocType = DocType.Project;
        private PWIntegratorNet.PWPollingSet m_Polling = new PWIntegratorNet.PWPollingSet();
        private bool m_bRefPollingStopped = true;
        private RefInfoCache m_LocalReferenceCache = new RefInfoCache();

        private DsDocument()
        {
        }

        ~DsDocument()
        {
            if (m_oDelayedCheckinPerformer != null)
                m_oDelayedCheckinPerformer.Stop();
        }

        /// <summary>
        /// Initialize document data
        /// </summary>
        /// <param name="pProvider">dms provider</param>
        /// <param name="eDocType">document type</param>
        internal DsDocument(PWIntegratorNet.PWProvider pProvider, DocType eDocType)
        {
            m_pProvider = pProvider;
            m_eDocType = eDocType;
            m_Polling.TimeToWait = Configuration.CentralFilePollingInterval;
            m_Polling.documentChanged += new PWIntegratorNet.PWPollingSet.DocumentChangedEventHandler(Polling_documentChanged);

            m_oDelayedCheckinPerformer = new DelayedCheckinPerformer(this,
                Configuration.DelayedCheckinInterval, Configuration.DelayedCheckinTimeout);
            m_oDelayedCheckinPerformer.FileUnlockTimeoutEvent += new EventHandler(FileUnlockTimeoutHandler);
        }

        /// <summary>
        /// unique id for document
        /// </summary>
        public long DocID
        {
            get { return m_lDocID; }
            set { m_lDocID = value; }
        }

        /// <summary>
        /// id of revit document
        /// </summary>
        public IntPtr AppID
        {
            get { return m_pAppID; }
            set { m_pAppID = value; }
        }

        /// <summary>
        /// path of document in application
        /// </summary>
        public string AppFilePath
        {
            get { return m_sAppFilePath; }
            set {
                m_sAppFilePath = value;

                // try to get working directory path
                string sWorkDirPath = DocStorage.Instance.GetWorkDirPath(m_sAppFilePath, m_eDocType);
                if(sWorkDirPath!="")
                    m_sWorkDirFilePath = sWorkDirPath;
            }
        }

        /// <summary>
        /// odma id of document
        /// </summary>
        public string DocumentODMAID
        {
            get { return m_sDocumentODMAId; }
            set { m_sDocumentODMAId = value; }
        }

        /// <summary>
        /// Document server moniker in PW format 
        /// </summary>
        public string ServerMoniker 
        {
            get 
            {
                if (string.IsNullOrEmpty(m_sServerMoniker))
                {
                    m_sServerMoniker = m_pProvider.GetDocumentMoniker(DocumentODMAID);
                }            
                return m_sServerMoniker;
            }
        }
        /// <summary>
        /// path of document in working directory
        /// </summary>
        public string WorkDirFilePath
        {
            get { return m_sWorkDirFilePath; }
            set
            {
                m_sWorkDirFilePath = value;

                // try to get application path
                string sAppPath = DocStorage.Instance.GetAppPath(m_sWorkDirFilePath, m_eDocType);
                if (sAppPath != "")
                    m_sAppFilePath = sAppPath;
            }
        }

        /// <summary>
        /// indicates that document is checked in
        /// </summary>
        public bool IsReadOnly
        {
            get { return m_bIsReadOnly; }
            set { m_bIsReadOnly = value; }
        }

        /// <summary>
        /// return true if document can be written
        /// </summary>
        public bool IsWritable
        {
            get 
            {
                if (!m_bIsWritableChecked && !string.IsNullOrEmpty(m_sDocumentODMAId))
                {
                    m_bIsWritableChecked = true;
                    m_bIsWritable = m_pProvider.FileCanBeWritten(m_sDocumentODMAId);
                }

                return m_bIsWritable;
            }
        }

        /// <summary>
        /// indicates whether document open in revit
        /// </summary>
        public bool IsOpenInRevit
        {
            get { return AppID != IntPtr.Zero; }
        }
        /// <summary>
        /// return true if document is remote
        /// </summary>
        public bool IsRemote
        {
            get { return m_bIsRemote; }
            set { m_bIsRemote = value; }
        }       

        /// <summary>
        /// indicates that document is new and was not saved yet
        /// </summary>
        public bool IsNew
        {
            get { return m_bIsNew; }
            set { m_bIsNew = value; }
        }       

        public bool IsResolveLinksDialogShownOnOpen
        {
            get { return m_bIsResolveLinksDialogShownOnOpen; }
            set { m_bIsResolveLinksDialogShownOnOpen = value; }
        }

        /// <summary>
        /// when permission documents are checking in or out
        /// </summary>
        public bool WritingPermissionDocuments
        {
            get { return m_bWritingPermissionDocuments; }
            set { m_bWritingPermissionDocuments = value; }
        }

        private bool m_bWritingPermissionDocuments = false;

        /// <summary>
        /// while the check-in thread opens the permission documents to see if they are locked (kept apart from
        /// WritingPermissionDocuments, which another thread may save and restore meanwhile)
        /// </summary>
        internal bool CheckingPermissionDocuments { get; set; }

        /// <summary>
        /// true if document is disposed
        /// </summary>
        public bool Disposed
        {
            get { return m_bDisposed; }
        }

        /// <summary>
        /// type of document
        /// </summary>
        public DocType DocType
        {
            get { return m_eDocType; }
        }

        /// <summary>
        /// document became central file
        /// </summary>
        public void MakeCentral()
        {
            m_eDocType = DocType.CentralFile;

            Logger.WriteTrace("Document became Central File: " + AppFilePath);
        }

        /// <summary>
        /// Returns list of all permission services of a current model
        /// </summary>
        internal ArrayList PermissionDocs
        {
            get { return m_PermissionDocs; }
        }

        ArrayList m_PermissionDocs = new ArrayList();

        /// <summary>
        /// event occurs if local copy was saved to central file
        /// </summary>
        public event LocalCopySavingToCentralEventHandler LocalCopySavingToCentral;

        /// <summary>
        /// central file
        /// </summary>
        public DsDocument CentralFile
        {
            get { return m_CentralFile; }
            set { 
                if(DocType!=DocType.LocalCopy)
                    Logger.WriteWarning("Attempt to setup not central file to non local copy document");

                if (value.DocType != DocType.CentralFile)
                    Logger.WriteWarning("Attempt to setup not central file as central");

                if (m_CentralFile != null)
                {
                    Logger.WriteError("Attempt to setup not central file to local copy where central file allready set");
                    throw new Exception("Central file cannot be reassigned");
                }

                if(value!=null)
                     Logger.WriteTrace("Central file: " + value.AppFilePath + " is set for document: " + AppFilePath);

                m_CentralFile = value;
                m_CentralFile.SaveToCentral += new SaveToCentralEventHandler(this.CentralFile_SaveToCentral);
                m_CentralFile.ReloadLatest += new ReloadLatestEventHandler(this.CentralFile_ReloadLatest);
            }
        }

        private void CentralFile_ReloadLatest(object sender, EventArgs e)
        {
        }

        private void CentralFile_SaveToCentral(object sender, EventArgs e)
        {
            if (DocType != DocType.LocalCopy)
            {
                Logger.WriteError("allowed for local copy only");
                throw new Exception("allowed for local copy only");
            }

            DsDocument oSavedCentralFile = sender as DsDocument;
            if (oSavedCentralFile == null || oSavedCentralFile != CentralFile)
            {
                Logger.WriteError("Wrong central file");
                return;
            }

            if (LocalCopySavingToCentral != null)
                LocalCopySavingToCentral(this, oSavedCentralFile);
        }

        /// <summary>
        /// event occurs if some workshared file is changed on server
        /// </summary>
        public event WorksharedFileChangedEventHandler WorksharedFileChanged;

        /// <summary>
        /// event occurs when workshared file is locked or unlocked
        /// </summary>
        public event WorksharedFileLockedEventHandler WorksharedFileLocked;

        #endregion

        #region General document operations

        /// <summary>
        /// update copy on server
        /// </summary>
        /// <param name="bShowCommentDlg"></param>
        /// <param name="RecType"></param>
        public bool UpdateServerCopy(bool bShowCommentDlg, ARecType RecType)
        {
            if (IsReadOnly)
                return false;
            
            // if permission file and was created in project directory - update copy in working dir
            if (DocType == DocType.Permission)
            {
                if (!UpdateCopyInWorkingDirectory())
                {
                    Logger.WriteError("Cannot copy permission file " + WorkDirFilePath + " from application folder to PW workdir");
                    return false;
                }
            }
            else if (DocType == DocType.CentralFile)
            {
                if(!IsReadOnly && IsOpenInRevit)
                    foreach (DsDocument pdoc in PermissionDocs)
                    {
                        pdoc.UpdateCopyInWorkingDirectory();
                    }
            }

           WritingPermissionDocuments = true;
            if (m_pProvider.UpdateServerCopy(WorkDirFilePath, bShowCommentDlg))
            {
                AddAuditRecord(RecType);
                Logger.WriteTrace("Document server copy updated: " + WorkDirFilePath);
                WritingPermissionDocuments = false;
                return true;
            }
            else
            {
                Logger.WriteError("Updating server copy of " + WorkDirFilePath + " failed");
                WritingPermissionDocuments = false;
                return false;
            }
        }

        /// <summary>
        /// close document
        /// </summary>
        private void Close(bool bLeaveCopy)
        {
            StopPolling();
            StopReferencePolling();
            StopPermissionFileCheckInThread();

            m_LocalReferenceCache = null;
            m_Polling = null;
            m_bRefPollingStopped = true;

            // if remote document - need file checkin
            if (IsRemote && DocStorage.Instance.IsLoggedIn)
            {
                // if file is writable - need check in
                if (!IsReadOnly)
                {
                    CheckIn(false, bLeaveCopy, false, false);
                    return;
                }
                else
                {
                    if (IsPermissionFilesWerentCheckedIn)
                        CheckinPermissionDocuments();

                    // if it is readonly - close 
                    m_pProvider.CloseDocument(WorkDirFilePath);
                }

                Dispose();
            }
            else
                Dispose();
        }

        /// <summary>
        /// close document and check it in
        /// </summary>
        public void Close()
        {
            Close(false);
        }

        /// <summary>
        /// close document and check it in but leave local copy
        /// </summary>
        public void CloseLeaveCopy()
        {
            Close(true);
        }

        /// <summary>
        /// cleanup
        /// </summary>
        private void DisposeInternal()
        {
            try
            {
                // prevent recursion
                if (m_bDisposingStarted)
                    return;

                m_bDisposingStarted = true;

                // close central file
                if (CentralFile != null)
                {
                    CentralFile.Close();
                    m_CentralFile = null;
                }

                StopPolling();
                StopReferencePolling();

                m_LocalReferenceCache = null;
                m_Polling = null;
                m_bRefPollingStopped = true;

                if (DocType.CentralFile == DocType)
                    foreach (DsDocument pdoc in PermissionDocs)
                        pdoc.Close();

                // clean workdirectory only if document is readonly or local
                if (IsReadOnly || !IsRemote)
                {
                    m_oDelayedCheckinPerformer = null;
                    m_bDisposed = true;
                    DocStorage.Instance.DeleteDocument(this);
                }
            }
            catch (Exception e)
            {
                Logger.WriteError("Error on document dispose: " + e.ToString());
            }

            m_bDisposed = true;
            Logger.WriteTrace("Document disposed: " + AppFilePath);
        }

        /// <summary>
        /// cleanup
        /// </summary>
        public void Dispose()
        {
            DisposeInternal();
        }

        /// <summary>
        /// checkin document
        /// </summary>
        public ErrStatus CheckIn(bool bSilent, bool bLeaveCopy, bool bForcedCheckIn, bool bWithComDlg)
        {
            // cannot perform check in for readonry doc
            if (IsReadOnly)
                return ErrStatus.Fail;
                                
            // stop delayed checkin if any
            if (m_oDelayedCheckinPerformer!=null)
                m_oDelayedCheckinPerformer.Stop();

            // for permissions do not need to do checkout/checkin
            if (this.DocType == DocType.Permission)
            {
                // document checkin
                // copy saved document to checkin directory
                if (!UpdateCopyInWorkingDirectory())
                    return ErrStatus.Fail;

                ErrStatus nStatus = (ErrStatus)m_pProvider.UnlockDocument(this.DocumentODMAID, true);
                if (ErrStatus.OK == nStatus)
                {
                    IsReadOnly = true;
                    Logger.WriteTrace("Document checked in: " + WorkDirFilePath);
                }
                else
                {
                    Logger.WriteError("Document check in failed: " + WorkDirFilePath);
                }

                return nStatus;
            }
            else if(this.DocType == DocType.CentralFile)
            {
                 if(!IsReadOnly && IsOpenInRevit)
                // copy all permission files to working folder for auto saving during transaction
                foreach (DsDocument pdoc in PermissionDocs)
                {
                    pdoc.UpdateCopyInWorkingDirectory();
                }
            }

            AppID = IntPtr.Zero;

            // check if file is closed
            try
            {
                FileStream fs = File.Open(AppFilePath, FileMode.Open, FileAccess.Write, FileShare.None);
                if (fs != null && !m_bDelayCheckIn)
                {
                    fs.Close();

                    if (DocType.CentralFile == DocType)
                        WritingPermissionDocuments = true;

                    if (m_pProvider.CheckIn(WorkDirFilePath, true, bSilent,bWithComDlg))
                    {
                        Logger.WriteTrace("Document checked in: " + WorkDirFilePath);

                        if (DocType.CentralFile == DocType)
                        {                           
                            WritingPermissionDocuments = false;
                            foreach (DsDocument pdoc in PermissionDocs)
                            {
                                pdoc.IsReadOnly = true;
                            }
                        }

                        IsReadOnly = true;
                        if (bLeaveCopy)
                        {
                            if (DocType.CentralFile == DocType)
                            {
                                bool bIsReadOnly = false;
                                bool bLatestRevision = false;
                                m_pProvider.OpenDocumentReadWrite(DocumentODMAID, ref bIsReadOnly, true, ref bLatestRevision, false);
                                DoCentralFileCheckin(true);
                            }
                            else
                            {
                                if ("" == m_pProvider.OpenDocumentReadonly(DocumentODMAID, false))
                                    return ErrStatus.Fail;
                            }
                        }
                        else
                            Dispose();
                    }
                    else
                    {
                        Logger.WriteError("Check in failed for "+WorkDirFilePath);

                        // additional cleanup needed
                        if (DocType.CentralFile == DocType)
                        {
                            foreach(DsDocument pdoc in PermissionDocs)
                            {
                                pdoc.IsReadOnly = true;
                                pdoc.Dispose();
                            }
                            PermissionDocs.Clear();
                            WritingPermissionDocuments = false;
                        }

                        IsReadOnly = true;                    
                        return ErrStatus.Fail;
                    }

                    return ErrStatus.OK;
                }
                else 
                {
                    if (fs != null)
                        fs.Close();

                    // schedule check in
                    m_bDelayCheckIn = false;
                    if (!bForcedCheckIn)
                    {
                        Logger.WriteTrace("Checkin delayed for: " + AppFilePath);
                        m_oDelayedCheckinPerformer.Start(bSilent, bLeaveCopy);
                        return ErrStatus.OK;
                    }
                }
            }
            catch (Exception)
            {
                // if exception - means file is open - schedule check in
                m_bDelayCheckIn = false;
                if (!bForcedCheckIn)
                {
                    // data file is open - schedule check in
                    m_oDelayedCheckinPerformer.Start(bSilent, bLeaveCopy);
                    Logger.WriteTrace("Started delayed check in of " + WorkDirFilePath);
                    return ErrStatus.OK;
                }
            }

            Logger.WriteError("Check in failed for " + WorkDirFilePath);
            return ErrStatus.Fail;
        }

        /// <summary>
        /// called by the timer when file is not checked in for some time
        /// </summary>
        internal void FileUnlockTimeoutHandler(object sender, EventArgs args)
        {
            MessageBox.Show(DocStorage.Instance.AppWindow, String.Format(LocalizedStrings.CheckinError, AppFilePath),
                LocalizedStrings.GeneralDlgTitle);

            DocStorage.Instance.DeleteDocument(this);
        }

        /// <summary>
        /// lock document
        /// </summary>
        public ErrStatus LockDocument()
        {
            ErrStatus nStatus = ErrStatus.Fail;
            if ((DocType.CentralFile == DocType))
            {
                bool bOldWritingPermissionDocuments = WritingPermissionDocuments;
                WritingPermissionDocuments = true;

                // update local copy first
                string sLocalPath = "";
                if (!m_pProvider.UpdateLocalCopy(DocumentODMAID, ref sLocalPath, true)) // Update local copy
                {
                    WritingPermissionDocuments = bOldWritingPermissionDocuments;

                    Logger.WriteError("Failed to copy out document: " + DocumentODMAID);
                    return ErrStatus.Fail;
                }

                // Lock document for exclusive use.                
                nStatus = (ErrStatus)m_pProvider.LockDocument(DocumentODMAID);
                if(nStatus!=ErrStatus.OK)
                {
                    WritingPermissionDocuments = bOldWritingPermissionDocuments;

                    Logger.WriteError("Failed to checkout document: " + DocumentODMAID);
                    return nStatus;
                }

                // update reference information
                m_pProvider.UpdateReferenceCache(DocumentODMAID);

                foreach (DsDocument pdoc in PermissionDocs)
                {
                    pdoc.UpdateCopyInApplicationDirectory();
                    pdoc.IsReadOnly = false;
                }
                IsReadOnly = false;

                WorksharedFileLocked(this, true);

                WritingPermissionDocuments = bOldWritingPermissionDocuments;

                Logger.WriteTrace("Document checked out: " + WorkDirFilePath);
            }
            else if (IsReadOnly)
            {
                nStatus = (ErrStatus)m_pProvider.LockDocument(DocumentODMAID);
                if (ErrStatus.OK == nStatus)
                {
                    Logger.WriteTrace("Document checked out: " + WorkDirFilePath);
                    IsReadOnly = false;
                }
                else
                {
                    Logger.WriteError("Cannot checkout document: " + WorkDirFilePath);
                }
            }
            else
                nStatus = ErrStatus.OK;

            return nStatus;
        }

        #endregion

        #region Local copies operations
        /// <summary>
        /// update copy in working directory with application directory
        /// needed for permission documents
        /// </summary>
        private bool UpdateCopyInWorkingDirectory()
        {
            // only permission documents can invoke this function
            if (DocType != DocType.Permission)
                throw new Exception("Invalid document type");

            // doc was checked out and was not open in revit - copy on working directory
            // if file does not exist in application folder - can't copy
            try
            {
                System.IO.Directory.CreateDirectory(Path.GetDirectoryName(WorkDirFilePath));
                System.IO.File.Copy(AppFilePath, WorkDirFilePath, true);
                Logger.WriteTrace(WorkDirFilePath + " copied from application folder to PW workdir");
            }
            catch (Exception e)
            {
                Logger.WriteTrace("Copying file " + WorkDirFilePath + " from application folder to PW workdir failed because " + e.Message);
                return false;
            }
           
            return true;
        }

        /// <summary>
        /// update copy in application folder with working directory
        /// needed for permission documents
        /// </summary>
        private bool UpdateCopyInApplicationDirectory()
        {
            // only permission documents can invoke this function
            if (DocType != DocType.Permission)
                throw new Exception("Invalid document type");

            // copy from working directory to application folder
            try
            {
                System.IO.Directory.CreateDirectory(Path.GetDirectoryName(AppFilePath));
                System.IO.File.Copy(WorkDirFilePath, AppFilePath, true);
                Logger.WriteTrace(WorkDirFilePath + " copied from PW workdir to application folder");
            }
            catch (Exception e)
            {
                Logger.WriteError("Copying file " + WorkDirFilePath + " from PW workdir to application folder failed because " + e.Message);
                return false;
            }

            return true;
        }

        /// <summary>
        /// purge local copy of document
        /// </summary>
        public bool PurgeLocalCopy()
        {
            // purge local copy - make sure document is checked in
            if (IsReadOnly)
            {
                if (m_pProvider.PurgeDocumentCopy(this.DocumentODMAID))
                {
                    // document local copy purged
                    Logger.WriteTrace("Document local copy purged for: " + AppFilePath);
                    return true;
                }
            }

            return false;
        }

        #endregion

        #region Local copies & Central File Interaction

        /// <summary>
        /// update backups for permission documents of local copy
        /// after document is checkout or sync executed
        /// </summary>
        public void UpdateBackups()
        {
            if (this.DocType != DocType.LocalCopy)
                return;

            Logger.WriteTrace("Updating backup folder for " + AppFilePath);

            bool bOldWritingPermissionDocuments = WritingPermissionDocuments;
            WritingPermissionDocuments = true;

            // application directory of local copy
            string sLCBackupFolder = Path.GetDirectoryName(this.AppFilePath) + "\\" + Path.GetFileNameWithoutExtension(this.AppFilePath) + "_backup";
            Logger.WriteTrace("Local copy backup folder: " + sLCBackupFolder);

            // application directory of central file
            string sCFBackupFolder = Path.GetDirectoryName(this.CentralFile.AppFilePath) + "\\" + Path.GetFileNameWithoutExtension(this.CentralFile.AppFilePath) + "_backup";
            Logger.WriteTrace("Central File backup folder: " + sCFBackupFolder);
            if (!Directory.Exists(sLCBackupFolder) || !Directory.Exists(sCFBackupFolder))
            {
                Logger.WriteWarning("One of backup directories does not exists");
                WritingPermissionDocuments = bOldWritingPermissionDocuments;
                return;
            }

            // retrieve backup file names
            string[] LCBackupFiles = Directory.GetFiles(sLCBackupFolder);
            string[] CFBackupFiles = Directory.GetFiles(sCFBackupFolder);

            ArrayList sLocalBackupFiles = new ArrayList(0); // list of backup files without foldeer
            foreach (string sLocalBackupFilePath in LCBackupFiles)
            {
                sLocalBackupFiles.Add(Path.GetFileName(sLocalBackupFilePath).ToLower());
            }                

            // check if they exist
            ArrayList sCFPermissions = new ArrayList(0);
            sCFPermissions.AddRange(PermissionFiles.Files);
            foreach (string sBackupFilePath in CFBackupFiles)
            {
                string sBackupFile = Path.GetFileName(sBackupFilePath).ToLower(); 
                if (!sLocalBackupFiles.Contains(sBackupFile) && !sCFPermissions.Contains(sBackupFile) &&
                        Path.GetExtension(sBackupFile) != ".slog") // .slog is a journal file - have to exclude it
                {
                    // if not exist in local copy backup - delete from central file backup
                    try
                    {
                        System.IO.File.Delete(sCFBackupFolder + "\\" + sBackupFile);
                        Logger.WriteTrace("Backup file deleted: " + sBackupFile);
                    }
                    catch (System.Exception)
                    {
                        Logger.WriteError("Backup file delete error: " + sBackupFile);
                    }
                }
            }

            WritingPermissionDocuments = bOldWritingPermissionDocuments;
        }

        #endregion

        #region Audit Trail

        /// <summary>
        /// add audit trail record for document
        /// </summary>
        /// <param name="RecType"></param>
        public void AddAuditRecord(ARecType RecType)
        {
            string sRecToSave = "";
            switch (RecType)
            {
                case ARecType.None:
                    return;
                case ARecType.CreateLC:
                    sRecToSave = String.Format(LocalizedStrings.CreateLCAuditRec, System.Net.Dns.GetHostName());
                    break;
                case ARecType.LoadFromCF:
                    sRecToSave = String.Format(LocalizedStrings.LoadFromCFAuditRec, System.Net.Dns.GetHostName());
                    break;
                case ARecType.SaveToCF:
                    sRecToSave = String.Format(LocalizedStrings.SaveToCFAuditRec, System.Net.Dns.GetHostName());
                    break;
                case ARecType.CreateCF:
                    sRecToSave = String.Format(LocalizedStrings.CreateCFAuditRec, System.Net.Dns.GetHostName());
                    break;
            }
            
            m_pProvider.AddAuditRecord(DocumentODMAID, sRecToSave);
        }

        #endregion

        #region Save Local operations

        /// <summary>
        /// save document without check in
        /// </summary>
        public bool SaveLocally()
        {
            // if not remote - save references attached
            if (!IsRemote)
            {
                SaveReferencesAttachedLocally();
                return true;
            }

            return m_pProvider.SaveDocument(DocumentODMAID);
        }

        /// <summary>
        /// delete file from server
        /// </summary>
        internal bool DeleteFromServer()
        {
            // dispose - close service    
            Dispose();

            return m_pProvider.DeleteDocument(WorkDirFilePath);
        }
        #endregion

        #region Permission File utilities
        /// <summary>
        /// Check if at least one permission file exists
        /// </summary>
        public bool CheckPermissionDocumentsExist(out bool bPermSetIsCorrupted)
        {
            string sFilePath = "", sFileName = "";
            bPermSetIsCorrupted = false;

            try
            {
                sFilePath = Path.GetDirectoryName(this.WorkDirFilePath) + "\\";
                sFileName = Path.GetFileNameWithoutExtension(this.WorkDirFilePath) + "_";
            }
            catch (Exception)
            {
                Logger.WriteError("CheckPermissionDocumentsExist: Failed to obtain permission files location");
                return false;
            }

            int nDocsFound = 0;
            foreach (string sPermissionFile in PermissionFiles.Files)
            {
                string spath = System.IO.Path.Combine(sFilePath, sFileName + sPermissionFile);
                if (DocStorage.Instance.IsDocumentExists(spath))
                    nDocsFound++;
            }

            // if not all and not 0 - set is corrupted
            bPermSetIsCorrupted = (PermissionFiles.Files.Length != nDocsFound) && (nDocsFound != 0);

            // at least one
            return nDocsFound > 0;
        }

        /// <summary>
        /// initialize list of permission service documents
        /// </summary>
        public bool InitializePermissionDocuments(bool CreateNewDocumentsonDMS)
        {
            if (PermissionDocs.Count > 0)
                return true;

            // file path for permission services
            string sFilePath = "", sFileName = "";
            try
            {
                sFilePath = Path.GetDirectoryName(this.WorkDirFilePath) + "\\";
                sFileName = Path.GetFileNameWithoutExtension(this.WorkDirFilePath) + "_";
            }
            catch (Exception)
            {
                Logger.WriteError("InitializePermissionDocuments: Failed to obtain permission files location");
                return false;
            }

            // store old flag - prevents handling of events for permissions - also for local copy
            bool bOldWritingPermissionDocuments = WritingPermissionDocuments;
            WritingPermissionDocuments = true; // enable update from working directory - and disable events

            foreach (string sPermissionFile in PermissionFiles.Files)
            {
                DsDocument pServiceDoc = null;
                string sODMAID = "", sMoniker = "";
                if (CreateNewDocumentsonDMS)
                {
                    // create new document on DMS - as satellite    
                    pServiceDoc = DocStorage.Instance.CreateDocument(sFilePath + sFileName + sPermissionFile, DocType.Permission);
                    if (pServiceDoc == null)
                    {
                        Logger.WriteError("Failed to create permission file on ProjectWise");
                        WritingPermissionDocuments = bOldWritingPermissionDocuments;
                        return false;
                    }
                }
                else
                {
                    // Need to check if permission file exists

                    string fullFilePath = System.IO.Path.Combine(sFilePath, sFileName + sPermissionFile);

                    // We're here only when CentralFile is not found locally, LocalCopy is open,
                    // when another LocalCopy was synchronized with CF and CF doesn't store permission files anymore
                    // (in previous releases).
                    // Therefore we must take copies of all permission files

                    if (DocStorage.Instance.OpenDocumentReadOnly(fullFilePath, ref sMoniker, ref sODMAID, true))
                    {
                        pServiceDoc = DocStorage.Instance.CreateDSDocument(DocType.Permission);
                        pServiceDoc.WorkDirFilePath = fullFilePath;
                        pServiceDoc.IsReadOnly = true;
                        pServiceDoc.IsRemote = true;
                        pServiceDoc.DocumentODMAID = sODMAID;

                        pServiceDoc.UpdateCopyInApplicationDirectory();
                    }
                    else if (!DocStorage.Instance.IsDocumentExists(fullFilePath))
                    {
                        // This means that the document does not exist on server
                        Logger.WriteWarning("Permission file " + System.IO.Path.GetFileName(fullFilePath) + " does not exist on server, upgrade required");
                        continue;
                    }
                    // In all other cases (if the same doc is already created) the code execution goes to
                    // the IF below
                }
                
                // get reference to new created document
                if (pServiceDoc != null)
                {
                    PermissionDocs.Add(pServiceDoc);

                    // add as satellite - only if new file was created
                    if (CreateNewDocumentsonDMS)
                    {
                        // add satellite document
                        if (!m_pProvider.AddSatelliteDocument(this.DocumentODMAID, pServiceDoc.DocumentODMAID))
                        {
                            Logger.WriteError("Failed to add permission file as satellite document");
                            WritingPermissionDocuments = bOldWritingPermissionDocuments;
                            return false;
                        }
                    }
                }
                else
                {
                    Logger.WriteWarning("Cannot initialize permission file: " + sPermissionFile + " for central file: " + sFileName);
                    WritingPermissionDocuments = bOldWritingPermissionDocuments;                
                    return false;
                }
            }

            // restore old flag
            WritingPermissionDocuments = bOldWritingPermissionDocuments;
            return true;
        }

        #endregion

        #region Central File Polling


        /// <summary>
        /// start polling for central file
        /// </summary>
        /// <param name="bRestart">if true- restart polling - begins from installing document list</param>
        public void StartPolling(bool bRestart)
        {
            if (DocType != DocType.CentralFile)
                throw new Exception("Attempt to start polling for non-Central File");

            if (m_bDisposed || m_Polling == null)
            {
                Logger.WriteWarning("Attempt to start polling for disposed document " + AppFilePath);
                return;
            }

            m_Polling.Stop();
            if (bRestart)
                m_Polling.Clear();

            // if local polling document list is empty - build it from current documents
            if (m_Polling.IsEmpty())
            {
                if (Configuration.CentralFilePollingInterval > 0)
                {
                    if (Configuration.NotifyOwnershipChanged)
                    {
                        // add self
                        m_Polling.AddDocument(WorkDirFilePath);

                        // add permission documents
                        foreach (DsDocument doc in PermissionDocs)
                        {
                            m_Polling.AddDocument(doc.WorkDirFilePath);
                        }
                    }
                    else
                    {
                        Logger.WriteTrace("Notifications for Central File operations on server are disabled for " + AppFilePath);
                        return;
                    }
                }
                else
                {
                    Logger.WriteTrace("Central File polling is disabled for " + AppFilePath);
                    return;
                }
            }

            m_Polling.Start();
            Logger.WriteTrace("Polling started for " + AppFilePath);
        }


        /// <summary>
        /// Schedule checkin of CentalFile on Sync operation
        /// </summary>
        public void ScheduleCentralFileCheckin()
        {
            if (DocType != DocType.CentralFile)
            {
                Logger.WriteError("ScheduleCentralFileCheckin for non central file");
            }

            Logger.WriteTrace("CentralFile checkin is scheduled");

            m_centralFileCheckinScheduled = true;
        }

        /// <summary>
        /// checkin central file
        /// </summary>
        public ErrStatus DoCentralFileCheckin(bool bSaveChanges)
        {
            ErrStatus nStatus = ErrStatus.Fail;
            if (DocType != DocType.CentralFile)
            {
                Logger.WriteError("DoCentralFileCheckin for non central file");
                return ErrStatus.Fail;
            }

            WritingPermissionDocuments = true;

            // check in service documents first
            nStatus = CheckinPermissionDocuments(true, bSaveChanges);
            if (ErrStatus.OK != nStatus)
            {
                Logger.WriteError("Central File check in failed - permission files can not be checked in");
                WritingPermissionDocuments = false;
                return nStatus;
            }
            WritingPermissionDocuments = false;

            IsPermissionFilesWerentCheckedIn = false;

            nStatus = (ErrStatus)m_pProvider.UnlockDocument(DocumentODMAID, bSaveChanges);
            if (ErrStatus.OK == nStatus)
            {
                IsReadOnly = true;
                Logger.WriteTrace("Central File has been checked in");

                m_centralFileCheckinScheduled = false;

                WorksharedFileLocked(this, false);
            }
            else
            {
                Logger.WriteError("Central File check in failed");
            }

            return nStatus;
        }


        /// <summary>
        /// central file save to central document
        /// </summary>
        internal event SaveToCentralEventHandler SaveToCentral;

        /// <summary>
        /// callback from document watcher
        /// </summary>
        /// <param name="obj"></param>
        private void logWatcher_SaveToCentral(object obj)
        {
            if (SaveToCentral != null)
                SaveToCentral(this, null);

            if (m_centralFileCheckinScheduled)
                DoCentralFileCheckin(true);
        }

        /// <summary>
        /// central file reload latest copy and update working cache from it
        /// </summary>
        public event ReloadLatestEventHandler ReloadLatest;

        /// <summary>
        /// called when ProjectWise upgrades Central File
        /// </summary>
        private void logWatcher_ReloadLatest(object obj)
        {
            Logger.WriteTrace("Reload latest for central file");
            if (ReloadLatest != null)
                ReloadLatest(this, null);
        }

        private void StopPolling()
        {
            // stop polling
            if (m_Polling != null)
            {
                m_Polling.Stop();
                Logger.WriteTrace("Polling stopped for " + WorkDirFilePath);
            }
            else
                Logger.WriteTrace("Polling already stopped for " + WorkDirFilePath);
        }

        /// <summary>
        /// callback when file changes on server
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void Polling_documentChanged(object sender, PWIntegratorNet.PWPollingSet.DocumentChangedEventArgs e)
        {
            Logger.WriteTrace("Document " + e.OdmaID + " has been changed on server");

            if (e.OdmaID == DocumentODMAID && WorksharedFileChanged!=null)
                WorksharedFileChanged(this);
            else
            {
                foreach(DsDocument pdoc in PermissionDocs)
                {
                    if (e.OdmaID == pdoc.DocumentODMAID && WorksharedFileChanged != null)
                    {
                        WorksharedFileChanged(pdoc);
                        break;
                    }
                }
            }
        }
        #endregion

        #region Update server copies
        /// <summary>
        /// ask dms to update local copy
        /// </summary>
        /// CAUTION !!!!
        /// do not call on transaction or on application event - must be called on idle revit thread
        /// otherwise crash
        /// CAUTION !!!!
        public bool UpdateLocalCopy()
        {
            if (!IsRemote)
                return false;

            // suppress update from working directory
            bool bOldWritingPermissionDocuments = WritingPermissionDocuments;
            WritingPermissionDocuments = true;

            // update local copy of latest version - even in caase when document is checked out readonly file version is updated
            string sLocalFilePath = "";
            bool bResult = m_pProvider.UpdateLocalCopy(DocumentODMAID, ref sLocalFilePath, true);

            // restore original
            WritingPermissionDocuments = bOldWritingPermissionDocuments;

            Logger.WriteTrace("Updated local copy of " + WorkDirFilePath + " with result " + bResult.ToString());
            return bResult;
        }

        /// <summary>
        /// update server copies of permission documets
        /// in order to update documents creator/editor/creation and revision date
        /// depending on checkinout mode
        /// </summary>
        /// <param name="bLeaveCheckedOut"></param>
        /// <param name="bPullCopiesFromAppDir"></param>
        public void UpdateAllPermissionsDocumentsOnDms(bool bLeaveCheckedOut, bool bPullCopiesFromAppDir)
        {
            if (this.DocType != DocType.CentralFile)
                throw new Exception("Attempt to start updating server copy of permission files for non-Central File");

            Logger.WriteTrace("Started updating server copy of permission files for Central File " + WorkDirFilePath);

            try
            {
                // suppress polling
                StopPolling();

                // do all the stuff
                foreach (DsDocument PermissionDoc in PermissionDocs)
                {
                    // check out
                    if (!PermissionDoc.IsReadOnly || PermissionDoc.LockDocument() == ErrStatus.OK)
                    {
                        // update from App to WorkDir
                        if (bPullCopiesFromAppDir)
                            PermissionDoc.UpdateCopyInWorkingDirectory();

                        if (bLeaveCheckedOut)
                        {
                            // update
                            if (!PermissionDoc.UpdateServerCopy(false, ARecType.None))
                                Logger.WriteError("Cannot update server copy of " + PermissionDoc.AppFilePath);
                        }
                        else
                        {
                            // check in without save
                            ErrStatus nStatus = PermissionDoc.CheckIn(true, true, false, false);
                            if (ErrStatus.OK != nStatus)
                                Logger.WriteError("Cannot check in " + PermissionDoc.AppFilePath);
                        }
                    }
                    else
                        Logger.WriteError("Cannot check out " + PermissionDoc.AppFilePath);
                }
            }
            catch (Exception e)
            {
                Logger.WriteError("UpdateAllPermissionsDocumentsOnDms failed: " + e.ToString());
            }
            finally
            {
                // restart polling - update polling document list
                StartPolling(false);
            }

            Logger.WriteTrace("Ended updating server copy of permission files for Central File " + WorkDirFilePath);
        }

        /// <summary>
        /// update all permission documents from server - to local copy
        /// central file is updated from working cache on save
        /// </summary>
        /// <param name="bUpdateLocalCopy">true - update local copy of document - leave check out - false - only copy from working directory to app directory</param>
        public bool UpdateAllPermissionsDocumentsLocally(bool bUpdateLocalCopy)
        {
            if (this.DocType != DocType.CentralFile)
                throw new Exception("Attempt to start updating permission files from server for non-Central File");

            Logger.WriteTrace("Started updating permission files from server for Central File " + WorkDirFilePath);

            bool bResult = true; // OK
            bool bOldWritingPermissionDocuments = WritingPermissionDocuments;
            try
            {
                // suppress polling
                StopPolling();
                WritingPermissionDocuments = true; // avoid copy from AppFolder to WorkingDirectory on file checkin

                // do all the stuff
                foreach (DsDocument PermissionDoc in PermissionDocs)
                {
                    if (PermissionDoc.IsReadOnly)
                    {
                        // update local copy
                        if (bUpdateLocalCopy)
                        {
                            if (!PermissionDoc.UpdateLocalCopy())
                            {
                                Logger.WriteError("Cannot update local copy of " + PermissionDoc.WorkDirFilePath);
                                bResult = false;
                                break;
                            }
                        }

                        // copy from working dir to application directory - table view related stuff
                        if (!PermissionDoc.UpdateCopyInApplicationDirectory())
                        {
                            Logger.WriteError("Cannot copy " + PermissionDoc.WorkDirFilePath + " from working directory to application directory");
                            bResult = false;
                            break;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Logger.WriteError("Updating permission files from server for Central File failed: " + e.ToString());
                bResult = false;
            }
            finally
            {
                // restart polling - update polling document list
                StartPolling(false);
                WritingPermissionDocuments = bOldWritingPermissionDocuments;
            }
            Logger.WriteTrace("Ended updating permission files from server for Central File " + WorkDirFilePath);
            return bResult;
        }

        /// <summary>
        /// check out permission documents
        /// </summary>
        public ErrStatus CheckoutPermissionDocuments()
        {
            Logger.WriteTrace("Starting check out of permission files for Central File " + AppFilePath);


            // suppress polling
            StopPolling();

            // suppress update from working directory
            bool bOldWritingPermissionDocuments = WritingPermissionDocuments;
            WritingPermissionDocuments = true;

            // leave checked out
            foreach (DsDocument PermissionDoc in PermissionDocs)
            {
                // update local copy
                bool bChanged = false;
                if (PermissionDoc.IsReadOnly && m_pProvider.IsDocumentModifiedLocally(PermissionDoc.DocumentODMAID, out bChanged))
                {
                    if (bChanged)
                    {
                        // purge - detached document version info will be left
                        Logger.WriteTrace("Locally modified permission file is purged: " + PermissionDoc.WorkDirFilePath);
                        PermissionDoc.PurgeLocalCopy();
                    }
                }
            }
            
            // check out permission documents
            ErrStatus nStatus = ErrStatus.Fail;

            nStatus = (ErrStatus)m_pProvider.LockSatellites(DocumentODMAID);
            if (nStatus != ErrStatus.OK)
            {
                WritingPermissionDocuments = bOldWritingPermissionDocuments;

                Logger.WriteError("Permission files check out failed for Central File " + AppFilePath);
                return nStatus;
            }

            // need to update application document from working area
            foreach (DsDocument PermissionDoc in PermissionDocs)
            {
                // update app only - keep permission cache in working area - will be updated on workingcache save
                PermissionDoc.UpdateCopyInApplicationDirectory();
                PermissionDoc.IsReadOnly = false;
            }
            Logger.WriteTrace("Ended check out of permission files for Central File " + AppFilePath);

            // notify about permission documents being validated
            if (PermissionDocs.Count > 0)
                WorksharedFileLocked(PermissionDocs[0] as DsDocument, true);

            WritingPermissionDocuments = bOldWritingPermissionDocuments;

            return nStatus;
        }

        /// <summary>
        /// check in permission documents
        /// </summary>
        public ErrStatus CheckinPermissionDocuments()
        {
            return CheckinPermissionDocuments(false, true);
        }

        /// <summary>
        /// checkin permission document
        /// </summary>
        /// <param name="bIgnoreErrors">ignore errors - do not stop enumirated list if one checkin fails</param>
        /// <param name="bUpdateToWorkDir"> update from application directory to working directory</param>
        public ErrStatus CheckinPermissionDocuments(bool bIgnoreErrors, bool bUpdateToWorkDir)
        {
            Logger.WriteTrace("Starting check in of permission files for Central File " + AppFilePath);

            bool bAllCheckedIn = true;
            foreach (DsDocument PermissionDoc in PermissionDocs)
            {
                if (!PermissionDoc.IsReadOnly)
                {
                    bAllCheckedIn = false;
                    break;
                }
            }

            if (bAllCheckedIn)
            {
                Logger.WriteTrace("Permission files for Central File " + AppFilePath+" are already checked in");
                m_bPermissionFilesWerentCheckedIn = false;
                return ErrStatus.OK;
            }

            // copy to working folder - for safety
            if (bUpdateToWorkDir)
            {
                foreach (DsDocument PermissionDoc in PermissionDocs)
                {
                    // update app only - keep permission cache in working area - will be updated on workingcache save
                    PermissionDoc.UpdateCopyInWorkingDirectory();
                }
            }

            //Check in permission documents
            ErrStatus nStatus = (ErrStatus)m_pProvider.UnlockSatellites(DocumentODMAID, true);
            if ((nStatus != ErrStatus.OK) && (!bIgnoreErrors))
            {
                Logger.WriteError("Permission files check in failed for Central File " + AppFilePath);
            }
            else
            { 
                // all permission documents are checked in
                foreach (DsDocument PermissionDoc in PermissionDocs)
                {
                    PermissionDoc.IsReadOnly = true;
                }

                // restart polling
                StartPolling(false);

                // notify delayed check-in to allow reset user name and refresh permission files list
                WorksharedFileLocked(PermissionDocs[0] as DsDocument, false);

                Logger.WriteTrace("Ended check in of permission files for Central File " + AppFilePath);
            }

            m_bPermissionFilesWerentCheckedIn = false;

            return nStatus;
        }

        /// <summary>
        /// free checked out permission documents without check in
        /// </summary>
        public ErrStatus FreePermissionDocuments()
        {
            Logger.WriteTrace("Starting freeing of permission files for Central File " + AppFilePath);

            ErrStatus nStatus = (ErrStatus)m_pProvider.UnlockSatellites(DocumentODMAID, false);
            if (nStatus != ErrStatus.OK)
            {
                Logger.WriteError("Permission files freeing failed for Central File " + AppFilePath);
            }
            else
            {
                // all permission documents are checked in
                foreach (DsDocument PermissionDoc in PermissionDocs)
                {
                    PermissionDoc.IsReadOnly = true;
                }

                // restart polling
                StartPolling(false);

                // notify delayed check-in to allow reset user name
                if (PermissionDocs.Count > 0)
                    WorksharedFileLocked(PermissionDocs[0] as DsDocument, false);

                Logger.WriteTrace("Ended freeing of permission files for Central File " + AppFilePath);
            }

            return nStatus;
        }

        #endregion

        #region Ownership query
        /// <summary>
        /// return the name of the owner of the document
        /// </summary>
        public string GetOwnerName(bool bCheckSatellites)
        {
            string sSatelliteOwnerName = "";

            // get owner name of document
            string sDocOwnerName = m_pProvider.GetDocumentOwner(DocumentODMAID);

            // if flag is set check satellite ownership
            if (bCheckSatellites)
                sSatelliteOwnerName = GetPermissionDocumentsOwnerName();

            // if sattelite name is not empty and is not user - use it as owner name
            if (!string.IsNullOrEmpty(sSatelliteOwnerName) && sSatelliteOwnerName.ToLower() != DocStorage.Instance.UserName.ToLower())
                sDocOwnerName = sSatelliteOwnerName;

            return sDocOwnerName;
        }

        /// <summary>
        /// returns checked out user name if any of permission documents of project document is checked in
        /// </summary>
        public string GetPermissionDocumentsOwnerName()
        {
            if (PermissionDocs.Count == 0)
                return "";

            string sMyUserName = DocStorage.Instance.UserName.ToLower();
            string sRetVal = "";
            string sDocOwner = "";

            foreach (DsDocument PermissionDoc in PermissionDocs)
            {
                sDocOwner = PermissionDoc.GetOwnerName(false);
                if (!string.IsNullOrEmpty(sDocOwner))
                {
                    sRetVal = sDocOwner; // return last non empty user name

                    // if it is NOT current user name - exit loop - return this name
                    // if it is current user - can search others to find different user name
                    if (sRetVal.ToLower() != sMyUserName)
                        break;
                }
            }

            return sRetVal;
        }

        #endregion

        #region Local Copy Operations

        /// <summary>
        /// check if the file open by application
        /// if file does not exist on the disk - returns true
        /// if file can not be oppened  - returns true
        /// </summary>
        /// <returns>true if file is locked by app); false means that file is not locked</returns>
        private bool IsLockedByApplication()
        {
            if (System.IO.File.Exists(this.AppFilePath))
            {
                try
                {
                    System.IO.FileStream stream = System.IO.File.Open(AppFilePath, FileMode.Open,
                        FileAccess.Write, FileShare.None);
                    if (stream != null)
                    {
                        stream.Close();
                        return false; // local copy is not locked by app
                    }
                }
                catch { }
            }

            return true; // by default - locks are on - to prevent checkin
        }

        /// <summary>
        /// returns true if any of permission documents is locked (open in application)
        /// used to postpone check in
        /// called on timer tick
        /// 
        /// for central file only
        /// </summary>
        internal bool ArePermissionDocumentsLocked()
        {
            if (DocType != DocType.CentralFile)
                Logger.WriteError("Invalid document type passed to ArePermissionDocumentsLocked");

            // avoid handling of permission files - otherwise deadlock is possible
            CheckingPermissionDocuments = true;

            foreach (DsDocument pdoc in PermissionDocs)
            {
                if (pdoc.IsLockedByApplication())
                {
                    CheckingPermissionDocuments = false;
                    return true;
                }
            }

            CheckingPermissionDocuments = false;

            return false;
        }

        #endregion

        #region Reference Operations

        /// <summary>
        /// only for references !!!
        /// 
        /// returns ReInfo from local copy references set that will be attached to document
        /// for example when reference is selected from file and then document saved without reference
        /// reference will be placed into m_ReferencesToAdd local document cache
        /// on the next save this function can be called to get pairs ElementId-OdmaId for temporary
        /// attached reference
        /// </summary>
        /// <param name="RefElmId">element id of reference</param>
        public RefInfo GetRefInfoFromLocalRefSetToAdd(ulong RefElmId)
        {
            if (m_LocalReferenceCache == null || m_LocalReferenceCache.ReferencesToAdd == null)
                return null;

            return m_LocalReferenceCache.ReferencesToAdd[RefElmId] as RefInfo;
        }

        /// <summary>
        /// returns name of the file for storing references attached locally
        /// </summary>
        /// <returns></returns>
        private string GetReferenceAttachedLocallyFileName()
        {
            return AppFilePath + ".refinfo.xml";
        }

        /// <summary>
        /// load references attached locally from disk
        /// </summary>
        private void LoadReferencesAttachedLocally()
        {
            if (IsRemote)
                return;

            // if references file does not exist - create empty cache
            if (!File.Exists(GetReferenceAttachedLocallyFileName()))
            {
                m_LocalReferenceCache = new RefInfoCache();
                Logger.WriteTrace("Cannot load references attached locally - so creating empty reference cache");
                return;
            }

            // load cache
            try
            {
                FileStream fsin = File.Open(GetReferenceAttachedLocallyFileName(), FileMode.Open);
                System.Runtime.Serialization.Formatters.Soap.SoapFormatter formatter = new
                    System.Runtime.Serialization.Formatters.Soap.SoapFormatter();
                formatter.AssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple;
               
                m_LocalReferenceCache = formatter.Deserialize(fsin) as RefInfoCache;                
                fsin.Close();

                Logger.WriteTrace("Local reference chache loaded");
            }
            catch (System.Exception e)
            {
                Logger.WriteError("Error while local reference cache initialization: " + e.Message);
            }

            // if load failed - create empty cache
            if (m_LocalReferenceCache == null)
            {
                m_LocalReferenceCache = new RefInfoCache();
                Logger.WriteTrace("Cannot load references attached locally - so creating empty reference cache");
            }
        }

        /// <summary>
        /// save references attached locally
        /// </summary>
        private void SaveReferencesAttachedLocally()
        {
            if (IsRemote)
                return;

            try
            {
                // log message
                string sFilePath = GetReferenceAttachedLocallyFileName();
                Logger.WriteTrace("Saving references to : " + sFilePath
                   + " for Document: " + WorkDirFilePath + "(" + AppFilePath + "\\" + AppID + ")");

                // serialize
                FileStream fsOut = File.Create(sFilePath);
                System.Runtime.Serialization.Formatters.Soap.SoapFormatter formatter =  new
                    System.Runtime.Serialization.Formatters.Soap.SoapFormatter();
                formatter.AssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple;
                
                formatter.Serialize(fsOut, m_LocalReferenceCache);
                
                fsOut.Close();
            }
            catch (System.Exception e)
            {
                Logger.WriteError("Error while SaveReferencesAttachedLocally: " + e.Message);
            }
        }

        /// <summary>
        /// attaches reference to the current document
        /// called when change of selection is occured
        /// reference document is checked out only (if it is not checked out yet)
        /// </summary>
        /// <param name="reference">reference document info</param>
        public bool AttachSelectedReference(DsDocument reference, ulong refelmId, bool bOverlay)
        {
            bool bRetVal = false;

            StopReferencePolling();
            if (IsRemote)
            {
                if (m_pProvider.ReferenceAttachSelected(DocumentODMAID, reference.WorkDirFilePath, refelmId, bOverlay ? PWIntegratorNet.ReferenceType.Overlay : PWIntegratorNet.ReferenceType.Attachment))
                {
                    Logger.WriteTrace("Reference: " + reference.WorkDirFilePath + " is attached to " + this.WorkDirFilePath);
                    bRetVal = true;
                }
            }
            else
            {
                // attach to local copy
                RefInfo refinfo = new RefInfo(refelmId);
                refinfo.ReferencePath = reference.WorkDirFilePath;
                refinfo.ReferenceODMAID = reference.DocumentODMAID;
                refinfo.Type = (bOverlay ? PWIntegratorNet.ReferenceType.Overlay : PWIntegratorNet.ReferenceType.Attachment);

                Logger.WriteTrace("Reference: " + reference.WorkDirFilePath + " is attached locally to " + this.WorkDirFilePath +
                    "(" + AppFilePath + "\\" + AppID + ")");

                m_LocalReferenceCache.AddReference(refinfo);
                bRetVal = true;
            }
            StartReferencePolling();

            return bRetVal;
        }

        /// <summary>
        /// attaches reference to the current document
        /// called on document save
        /// </summary>
        /// <param name="reference">reference document</param>
        /// <param name="refelmId">element id of reference</param>
        public bool AttachReference(DsDocument reference, UInt64 refelmId, bool bOverlay)
        {
            bool bRetVal = false;

            StopReferencePolling();
            if (IsRemote)
            {
                if (m_pProvider.ReferenceAttach(this.WorkDirFilePath, reference.DocumentODMAID, refelmId, bOverlay ? PWIntegratorNet.ReferenceType.Overlay : PWIntegratorNet.ReferenceType.Attachment))
                {
                    Logger.WriteTrace("Reference: " + reference.WorkDirFilePath + " is attached to " + this.WorkDirFilePath);
                    bRetVal = true;
                }
            }
            else
            {
                // attach to local copy
                RefInfo refinfo = new RefInfo(refelmId);
                refinfo.ReferencePath = reference.WorkDirFilePath;
                refinfo.ReferenceODMAID = reference.DocumentODMAID;
                refinfo.Type = (bOverlay ? PWIntegratorNet.ReferenceType.Overlay : PWIntegratorNet.ReferenceType.Attachment);

                Logger.WriteTrace("Reference: " + reference.WorkDirFilePath + " is attached locally to " + this.WorkDirFilePath +
                    "(" + AppFilePath + "\\" + AppID + ")");

                m_LocalReferenceCache.AddReference(refinfo);
                bRetVal = true;
            }
            StartReferencePolling();

            return bRetVal;
        }


        /// <summary>
        /// Called when revit doc is loaded 
        /// to avaid garbage in reference info cache recieved from dms
        /// </summary>
        /// <param name="RefElmId"></param>
        private bool IsReferenceInInitialReferenceSet(ulong RefElmId)
        {
            if (m_InitialReferenceSet == null)
                return false;

            foreach (RefInfo refinfo in m_InitialReferenceSet)
            {
                if (refinfo.RefElmId == RefElmId)
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// returns references attached to the current document
        /// </summary>
        public List<RefInfo> GetReferences()
        {
            // structure to return
            List<RefInfo> retval = new List<RefInfo>();      

            // get all references
            IDictionary<UInt64, PWIntegratorNet.PWProvider.ReferenceInformation> refs = m_pProvider.GetDocumentReferences(this.DocumentODMAID);            
            foreach (PWIntegratorNet.PWProvider.ReferenceInformation refinfo in refs.Values)
            {
                RefInfo entry = new RefInfo(refinfo.ElementID);
                entry.ReferenceODMAID = refinfo.DocumentODMAID;
                entry.ReferencePath = m_pProvider.ODMAIDToLocalPath(entry.ReferenceODMAID);

                retval.Add(entry);
            }

            return retval;
        }

        /// <summary>
        /// called on document open
        /// initialize references using references saved in model
        /// always checks out all reference models
        /// </summary>
        public bool InitializeReferences(List<RefInfo> ReferencesSavedInDocument)
        {
            return InitializeReferences(ReferencesSavedInDocument, false);
        }

        public bool InitializeReferences(List<RefInfo> ReferencesSavedInDocument, bool reload)
        {
            Logger.WriteTrace("Initializing references for: " + AppFilePath);
            bool bResult = false;
            m_InitialReferenceSet = ReferencesSavedInDocument;
            if (IsRemote)
            {
                //references known to dms but missing in the document are added to the list
                //so that they are opened as well
                bool bFound = false;
                IDictionary<ulong, PWIntegratorNet.PWProvider.ReferenceInformation> refs = m_pProvider.GetDocumentReferences(DocumentODMAID);
                foreach (PWIntegratorNet.PWProvider.ReferenceInformation refinfo in refs.Values)
                {

                    if (ReferencesSavedInDocument.Count == 0 && refinfo.ElementID != 0)
                        bFound = false;
                    else
                    {
                        bFound = false;
                        foreach (RefInfo rInfo in ReferencesSavedInDocument)
                        {
                            if (rInfo.RefElmId != 0 && refinfo.ElementID != 0 && refinfo.ElementID == rInfo.RefElmId)
                            {
                                bFound = true;
                                break;
                            }
                        }
                    }
                    if (!bFound)
                    {
                        RefInfo ri = new RefInfo(refinfo.ElementID);
                        ri.referenceGuid = refinfo.documentGuid;
                        ri.ReferenceODMAID = refinfo.DocumentODMAID;
                        ReferencesSavedInDocument.Add(ri);
                    }                                    
                }
                //next piece of code works for non network PW - checkout and open readonly
                foreach (RefInfo refinfo in ReferencesSavedInDocument)
                {
                    if (refinfo.RefElmId == 0)
                        throw new Exception("Incorrect RefElmId.");
                    string refpath = "";
                    if (this.m_pProvider.ReferenceOpen(WorkDirFilePath, ref refpath, refinfo.RefElmId,false, reload,false))
                    {
                        Logger.WriteTrace("Reference: " + refpath + " is initialized for document: " + WorkDirFilePath);
                        if (refinfo.ReferencePath.ToLower() != refpath.ToLower())
                        {
                            bResult = true;
                            refinfo.ReferencePath = refpath;
                        }
                    }
                }
            }
            else
                LoadReferencesAttachedLocally();

            return bResult;
        }

        /// <summary>
        /// synchronize references saves in document and references in local references cache with cache of project
        /// </summary>
        public void SynchronizeReferences(List<RefInfo> ReferencesSavedInDocument)
        {
            if (IsRemote)
                SynchronizeReferences(ReferencesSavedInDocument, this, true);
            else
                Logger.WriteError("invocation allowed for remote documents only");
        }

        /// <summary>
        /// synchronize references saves in document and references in local references cache with cache of project
        /// </summary>
        public void SynchronizeReferences(List<RefInfo> ReferencesSavedInDocument, DsDocument targetDoc, bool bDeleteReferencesMissingInThisDocument)
        {
            IDictionary<UInt64, PWIntegratorNet.PWProvider.ReferenceInformation> references =
                m_pProvider.GetDocumentReferences(targetDoc.DocumentODMAID);            

            if (references == null || (ReferencesSavedInDocument.Count == 0 && references.Count == 0))
                return;

            //while adding or remove references from document polling must be stopped otherwise deadlock is possible
            StopReferencePolling();

            List<RefInfo> operationList = new List<RefInfo>();            
            {
                // find references out of sync - to be attached
                foreach (RefInfo refinfoLocal in ReferencesSavedInDocument)
                {
                    if (!references.ContainsKey(refinfoLocal.RefElmId))  // reference was added to local copy only
                        operationList.Add(refinfoLocal);
                    else 
                    {
                        if(references[refinfoLocal.RefElmId].DocumentODMAID != refinfoLocal.ReferenceODMAID)
                            operationList.Add(refinfoLocal);

                        m_pProvider.SetLinkType(targetDoc.WorkDirFilePath, refinfoLocal.RefElmId, refinfoLocal.Type);
                    }
                }
            }
            {
                // find references out of sync to be detached
                List<RefInfo> operationList2 = new List<RefInfo>();
                // remote references already checked - check local only
                foreach (PWIntegratorNet.PWProvider.ReferenceInformation rinfoRemote in references.Values)
                {
                    bool bFound = false;
                    foreach (RefInfo refinfoLocal in ReferencesSavedInDocument)
                    {
                        if (refinfoLocal.RefElmId == rinfoRemote.ElementID)    // match only ElementId
                        {
                            // Save As without DMS
                            if (ErrStatus.OpenFromDisk == DocStorage.Instance.IsPWFile(refinfoLocal.ReferencePath))
                                break;

                            // compare by file names
                            string sCachedRefName = m_pProvider.ODMAIDToLocalPath(rinfoRemote.DocumentODMAID);
                            if (System.IO.Path.GetFileName(sCachedRefName).ToLower() == System.IO.Path.GetFileName(refinfoLocal.ReferencePath).ToLower())
                            {
                                bFound = true;
                                break;
                            }
                        }
                    }

                    if (!bFound)    // reference was deleted from this doc only
                    {

                        RefInfo ri = new RefInfo(rinfoRemote.ElementID);
                        ri.referenceGuid = rinfoRemote.documentGuid;
                        ri.ReferenceODMAID = rinfoRemote.DocumentODMAID;
                        if (!IsRemote)
                        {
                            if (bDeleteReferencesMissingInThisDocument || m_LocalReferenceCache.ReferencesToDelete.Contains(ri.RefElmId) ||
                                IsReferenceInInitialReferenceSet(ri.RefElmId))
                                operationList2.Add(ri);
                        }
                        else
                            operationList2.Add(ri);
                    }
                }

                foreach (RefInfo refinfoLocal in operationList)    // perform attach
                {
                    if (!IsRemote)
                    {
                        if (m_LocalReferenceCache.ReferencesToAdd.ContainsKey(refinfoLocal.RefElmId)
                            && !m_LocalReferenceCache.ReferencesToDelete.ContainsKey(refinfoLocal.RefElmId))
                        {
                            if(String.IsNullOrEmpty(refinfoLocal.ReferenceODMAID))
                            refinfoLocal.ReferenceODMAID = (m_LocalReferenceCache.ReferencesToAdd[refinfoLocal.RefElmId] as RefInfo).ReferenceODMAID;
                            refinfoLocal.Type = (m_LocalReferenceCache.ReferencesToAdd[refinfoLocal.RefElmId] as RefInfo).Type;
                        }
                    }
                    if (!String.IsNullOrEmpty(refinfoLocal.ReferenceODMAID) && m_pProvider.ReferenceAttach(targetDoc.WorkDirFilePath, refinfoLocal.ReferenceODMAID, refinfoLocal.RefElmId,
                        refinfoLocal.Type))
                    {
                        Logger.WriteTrace("Reference: " + refinfoLocal.ReferenceODMAID + "is attached to document: " +
                            targetDoc.WorkDirFilePath + " type is: " + refinfoLocal.Type.ToString());

                        bool bInInitialRefSet = false;
                        foreach (RefInfo rInfo in m_InitialReferenceSet)
                        {
                            if (rInfo.RefElmId == refinfoLocal.RefElmId)
                            {
                                bInInitialRefSet = true;
                                break;
                            }
                        }

                        if (!bInInitialRefSet)
                        {
                            m_InitialReferenceSet.Add(refinfoLocal);
                        }
                    }
                }

                foreach (RefInfo rinfo in operationList2)  // perform detach
                {
                    // do not detach those which are attached locally and added

                    bool isAttachedLocally = false;
                    foreach (RefInfo refinfoLocal in operationList)
                    {
                        if (refinfoLocal.RefElmId == rinfo.RefElmId && !String.IsNullOrEmpty(refinfoLocal.ReferenceODMAID))
                        {
                            isAttachedLocally = true;
                            break;
                        }
                    }

                    if (!isAttachedLocally)
                    {
                        if (targetDoc.DetachReference(rinfo.RefElmId))
                        {
                            Logger.WriteTrace("Reference: " + rinfo.ReferenceODMAID + "is removed from document: " +
                                    targetDoc.WorkDirFilePath + " type is: " + rinfo.Type.ToString());

                            for (int i = 0; i < m_InitialReferenceSet.Count; i++)
                            {
                                if (m_InitialReferenceSet[i].RefElmId == rinfo.RefElmId)
                                    m_InitialReferenceSet.RemoveAt(i);
                            }
                        }                            
                    }
                }

                m_LocalReferenceCache = new RefInfoCache();
                // while attaching or detaching operations polling was deliberately stopped
                // turn polling on
                StartReferencePolling();
            }
        }
        

        /// <summary>
        /// synchronize references saves in document and references in local references cache with cache of project
        /// </summary>
        public void SynchronizeReferencesAfterSaveAs(List<RefInfo> ReferencesSavedInDocument, DsDocument targetDoc)
        {
            DsDocument doc = this;
            // for local copy the references are taken from central file
            if (DocType.LocalCopy == DocType)
                doc = CentralFile;

            IDictionary<UInt64, PWIntegratorNet.PWProvider.ReferenceInformation> references =
                m_pProvider.GetDocumentReferences(doc.DocumentODMAID);

            if (references == null || (ReferencesSavedInDocument.Count == 0 && references.Count == 0))
                return;

            List<RefInfo> operationList = new List<RefInfo>();

            foreach (RefInfo refinfoLocal in ReferencesSavedInDocument)
            {
                if (references.ContainsKey(refinfoLocal.RefElmId))  // References are contained in CENTRAL not LOCAL file
                {
                    refinfoLocal.ReferenceODMAID = references[refinfoLocal.RefElmId].DocumentODMAID;
                    operationList.Add(refinfoLocal);
                }
                else
                {
                    // For SaveAs may save references to the local  copy 
                    // so we need to check if there were attached any references via local references cache
                    if (m_LocalReferenceCache.ReferencesToAdd.ContainsKey(refinfoLocal.RefElmId)
                             && !m_LocalReferenceCache.ReferencesToDelete.ContainsKey(refinfoLocal.RefElmId))
                    {
                        refinfoLocal.ReferenceODMAID = (m_LocalReferenceCache.ReferencesToAdd[refinfoLocal.RefElmId] as RefInfo).ReferenceODMAID;
                        operationList.Add(refinfoLocal);
                    }
                }
            }

            foreach (RefInfo refinfoLocal in operationList)    // perform attach
            {
                if (!String.IsNullOrEmpty(refinfoLocal.ReferenceODMAID) &&  m_pProvider.ReferenceAttach(targetDoc.WorkDirFilePath, refinfoLocal.ReferenceODMAID, 
                    refinfoLocal.RefElmId, refinfoLocal.Type))
                {
                    Logger.WriteTrace("Reference: " + refinfoLocal.ReferenceODMAID + "is attached to document: " +
                            targetDoc.WorkDirFilePath + " type is: " + refinfoLocal.Type.ToString());
                }
            }
        }

        /// <summary>
        /// validate references and return list of unresolved on dms or missing in repository
        /// </summary>
        public void ValidateReferences(List<RefInfo> ReferencesSavedInDocument , ref List<RefInfo> unresolvedOnDMS)
        {
            if (!IsRemote)
            {
                Logger.WriteWarning("Validate references cannot be invoked for local document");
                return;
            }
            IDictionary<UInt64, PWIntegratorNet.PWProvider.ReferenceInformation> references =
                m_pProvider.GetDocumentReferences(DocumentODMAID);

            if (references == null || (ReferencesSavedInDocument.Count == 0 && references.Count == 0))
                return;

            List<RefInfo> operationList = new List<RefInfo>();

            // find references out of sync - to be attached
            foreach (RefInfo refinfoLocal in ReferencesSavedInDocument)
            {
                if (!references.ContainsKey(refinfoLocal.RefElmId))  // reference was added to local copy only
                    operationList.Add(refinfoLocal);
            }

            foreach (RefInfo refinfoLocal in operationList)    // check that there is the file present in current repository
            {
                string sOdmaId = m_pProvider.LocalPathToODMAID(refinfoLocal.ReferencePath);
                if (sOdmaId == "")                
                    unresolvedOnDMS.Add(refinfoLocal);
            }
        }

        /// <summary>
        /// detaches reference from current document
        /// </summary>
        public bool DetachReference(UInt64 RefElmId)
        {
            bool bRetVal = false;

            // stop reference polling
            StopReferencePolling();
            
            if (IsRemote)
            {
                if (m_pProvider.DetachReference(DocumentODMAID, "", RefElmId))
                {
                    Logger.WriteTrace("Reference: " + RefElmId + "is detached from document: " + DocumentODMAID);
                    bRetVal = true;
                }
            }
            else
            {
                // add reference to detach cache
                m_LocalReferenceCache.DeleteReference(new RefInfo(RefElmId));
                Logger.WriteTrace("Reference: " + RefElmId + "is detached locally from document: " + this.WorkDirFilePath);
                bRetVal = true;
            }

            StartReferencePolling();

            return bRetVal;
        }

        /// <summary>
        /// start polling for references checked out by the document
        /// </summary>
        /// <returns></returns>
        public bool StartReferencePolling()
        {
            if (!IsRemote)
            {
                Logger.WriteError("Reference polling cannot be started for local document " + AppFilePath);
                return false;
            }

            if (Configuration.ReferencePollingInterval > 0)
            {
                // start reference polling
                if (m_bRefPollingStopped)
                {
                    if (m_pProvider.StartReferencePolling(WorkDirFilePath, (int)Configuration.ReferencePollingInterval))
                    {
                        Logger.WriteTrace("Reference polling is started for " + WorkDirFilePath);
                        m_bRefPollingStopped = false;
                    }
                    else
                    {
                        Logger.WriteWarning("Cannot start reference polling for " + WorkDirFilePath);
                        return false;
                    }
                }
                else
                    Logger.WriteWarning("Reference polling is already started for " + WorkDirFilePath);
            }
            else
                Logger.WriteTrace("Reference polling is not started for " + WorkDirFilePath + " because polling is turned off");

            return true;
        }

        /// <summary>
        /// stop references polling
        /// </summary>
        internal bool StopReferencePolling()
        {
            if (!IsRemote)
            {
                Logger.WriteError("Reference polling cannot be stopped for local document " + AppFilePath);
                return false;
            }

            // stop reference polling
            if (!m_bRefPollingStopped)
            {
                if (m_pProvider.StopReferencePolling(WorkDirFilePath))
                {
                    Logger.WriteTrace("Reference polling is stopped for " + WorkDirFilePath);
                    m_bRefPollingStopped = true;
                }
                else
                {
                    Logger.WriteWarning("Cannot stop reference polling for " + WorkDirFilePath);
                    return false;
                }
            }
            else
                Logger.WriteTrace("Reference polling is already stopped for " + WorkDirFilePath);

            return true;
        }

        #region Public Reference Functions

        /// <summary>
        /// check file for reference update
        /// called only when application stays idle - otherwise revit crashes
        /// </summary>
        /// <param name="bSilent"></param>
        public List<string> AskReloadReferences(bool bSilent)
        {
            List<string> reloadedPaths = new List<string>();

            string[] references = null;
            if (m_pProvider.DoReloadReferences(WorkDirFilePath, ref references, bSilent) && (references!=null))
            {
                foreach (string reference in references)
                {
                    // revit attempts to reload all files - not only references
                    string ext = Path.GetExtension(reference);

                    if (ext.ToLower() != ".bmp" && ext.ToLower() != ".jpg" && ext.ToLower() != ".jpeg" && ext.ToLower() != ".png" && ext.ToLower() != ".tif")
                    {
                        // inform user that file is updated
                        reloadedPaths.Add(reference);
                    }
                }
            }

            return reloadedPaths;
        }

        /// <summary>
        /// checkout reference if it was attached after loading or updated and is not checked out
        /// </summary>
        /// <param name="sReferenceFilePath"></param>
        public ErrStatus CheckOutReference(List<RefInfo> ReferencesSavedInDocument, string sReferenceFilePath)
        {
            // if we're working with central file, nothing is to be done here
            if (this.AppFilePath.ToLower() == sReferenceFilePath.ToLower())
                return ErrStatus.OK;

            // checkout only if reference is referenced present in DMS
            bool bIsReferenceInDMS = false;
            string sOdmaId = this.m_pProvider.LocalPathToODMAID(sReferenceFilePath);
            if (String.IsNullOrEmpty(sOdmaId))            
                return ErrStatus.OK;

            DsDocument currentDoc = DocType == DocType.LocalCopy ? this.CentralFile : this;

            IDictionary<UInt64, PWIntegratorNet.PWProvider.ReferenceInformation> references =
                  m_pProvider.GetDocumentReferences(currentDoc.DocumentODMAID);
            if (references == null || (ReferencesSavedInDocument.Count == 0 && references.Count == 0))
                return ErrStatus.OK;

            foreach (PWIntegratorNet.PWProvider.ReferenceInformation refinfoLocal in references.Values)
            {
                if (refinfoLocal.DocumentODMAID == sOdmaId)
                {
                    bIsReferenceInDMS = true;
                    break;
                }
            }
            if (!bIsReferenceInDMS)
            {
                foreach (RefInfo rinfo in ReferencesSavedInDocument)
                {
                    if (rinfo.ReferencePath.ToLower() == sReferenceFilePath.ToLower())
                    {
                        bIsReferenceInDMS = true;
                        break;
                    }
                }
            }
            
            ErrStatus nStatus;
            if (bIsReferenceInDMS)
            {
                nStatus = (ErrStatus)m_pProvider.LockDocument(sOdmaId);
                if (nStatus != ErrStatus.OK)
                    return nStatus;
            }

            return ErrStatus.OK; // Server does it automatically
        }
        
        /// <summary>
        /// checkin reference if needed
        /// </summary>
        /// <param name="sReferenceFilePath"></param>
        public ErrStatus CheckInReference(List<RefInfo> ReferencesSavedInDocument, string sReferenceFilePath)
        {
            // if we're working with central file, nothing is to be done here
            if (this.AppFilePath.ToLower() == sReferenceFilePath.ToLower())
                return ErrStatus.OK;
            
            // check in only if reference is referenced present in DMS
            bool bIsReferenceInDMS = false;
            string sOdmaId = this.m_pProvider.LocalPathToODMAID(sReferenceFilePath);
            if (String.IsNullOrEmpty(sOdmaId))
                return ErrStatus.OK;

            DsDocument currentDoc = DocType == DocType.LocalCopy ? this.CentralFile : this;
            
            IDictionary<UInt64, PWIntegratorNet.PWProvider.ReferenceInformation> references =
                m_pProvider.GetDocumentReferences(currentDoc.DocumentODMAID);
            if (references == null || (ReferencesSavedInDocument.Count == 0 && references.Count == 0))
                return ErrStatus.OK;

            foreach (PWIntegratorNet.PWProvider.ReferenceInformation refinfoLocal in references.Values)
            {
                if (refinfoLocal.DocumentODMAID == sOdmaId)
                {
                    bIsReferenceInDMS = true;
                    break;
                }
            }
            if (!bIsReferenceInDMS)
            {
                foreach (RefInfo rinfo in ReferencesSavedInDocument)
                {
                    if (rinfo.ReferencePath.ToLower() == sReferenceFilePath.ToLower())
                    {
                        bIsReferenceInDMS = true;
                        break;
                    }
                }
            }
            
            ErrStatus nStatus;
            if (bIsReferenceInDMS)
            {
                nStatus = (ErrStatus)m_pProvider.UnlockDocument(sOdmaId, true);
                if (nStatus != ErrStatus.OK)
                    return nStatus;
            }

            return ErrStatus.OK; // Server does it automatically            
        }

        #endregion

        #endregion

        #region Document properties

        /// <summary>
        /// show window with document properties
        /// </summary>
        public void ShowProperties()
        {
            if (!IsRemote)
            {
                Logger.WriteError("show properties  cannot be invoked for local document");
                return ;
            }
            m_pProvider.ShowProperties(WorkDirFilePath);
        }

        /// <summary>
        /// update polling inteval in properties for central file
        /// </summary>
        public void UpdatePollingIntervals()
        {
            // restart polling with correct intervals
            if (DocType == DocType.CentralFile)
            {
                // polling is restarted automatically on permission files checkin
                StopPolling();
                m_Polling.TimeToWait = Configuration.CentralFilePollingInterval;
                StartPolling(true);
            }

            if (DocType == DocType.CentralFile || DocType == DocType.Project || DocType == DocType.ProjTemplate)
            {
                // restart reference polling with correct intervals
                StopReferencePolling();
                StartReferencePolling();
            }
        }

        public bool PermissionsCheckinThreadStarted
        {
            get
            {
                bool val;
                lock (m_oSynchLock)
                {
                    val = m_bPermissionsCheckinThreadStarted;
                }

                return val;
            }
            set
            {
                lock (m_oSynchLock)
                {
                    m_bPermissionsCheckinThreadStarted = value;
                }
            }
        }

        #endregion

        public void UpdateReferences(List<RefInfo> ReferencesSavedInDocument)
        {
            Logger.WriteTrace("Updating reference information for: " + AppFilePath);
            if (DocType.CentralFile != DocType)
                return;

            // collect references known to dms but missing in the document
            List<RefInfo> operationList = new List<RefInfo>();
            IDictionary<ulong, PWIntegratorNet.PWProvider.ReferenceInformation> references = m_pProvider.GetDocumentReferences(DocumentODMAID);
            bool bFound = false;
            foreach (PWIntegratorNet.PWProvider.ReferenceInformation refinfoRemote in references.Values)
            {
                if (ReferencesSavedInDocument.Count == 0 && refinfoRemote.ElementID != 0)
                    bFound = false;
                else
                {
                    bFound = false;
                    foreach (RefInfo refinfoLocal in ReferencesSavedInDocument)
                    {
                        if (refinfoLocal.RefElmId != 0 && refinfoRemote.ElementID != 0 && refinfoRemote.ElementID == refinfoLocal.RefElmId)
                        {
                            bFound = true;
                            break;
                        }
                    }
                }
                if (!bFound)
                {
                    RefInfo ri = new RefInfo(refinfoRemote.ElementID);
                    ri.referenceGuid = refinfoRemote.documentGuid;
                    ri.ReferenceODMAID = refinfoRemote.DocumentODMAID;
                    operationList.Add(ri);
                }
            }

            // open missing references
            foreach (RefInfo refinfo in operationList)
            {
                if (refinfo.RefElmId == 0)
                    throw new Exception("Incorrect RefElmId");

                string sRefPath = "";
                if (m_pProvider.ReferenceOpen(WorkDirFilePath, ref sRefPath, refinfo.RefElmId, false, false, false))
                    Logger.WriteTrace("Reference: " + sRefPath + " is initialized for document: " + WorkDirFilePath);
            }
        }

        public RefInfo GetSavedRefInfo(ulong RefElmId)
        {
            RefInfo refInfo = null;
            IDictionary<ulong, PWIntegratorNet.PWProvider.ReferenceInformation> references = this.m_pProvider.GetDocumentReferences(this.DocumentODMAID);
            if (references != null && references.ContainsKey(RefElmId))
            {
                refInfo = new RefInfo(RefElmId);
                refInfo.RefElmId = RefElmId;
                refInfo.ReferenceODMAID = references[RefElmId].DocumentODMAID;
                refInfo.ReferencePath = this.m_pProvider.ODMAIDToLocalPath(refInfo.ReferenceODMAID);
            }
            return refInfo;
        }
        public bool CheckPermissionFilesCreationPossibility(string sMasterPath)
        {
            bool bOldWritingPermissionDocuments = WritingPermissionDocuments;
            WritingPermissionDocuments = true;

            // try to create the first permission file next to the master document
            string sFilePath = Path.GetDirectoryName(sMasterPath) + "\\";
            string sFileName = Path.GetFileNameWithoutExtension(sMasterPath) + "_";
            string sPermissionPath = sFilePath + sFileName + PermissionFiles.Files[0];
            string sCreatedID = m_pProvider.CreateDocument(sPermissionPath, 0);
            if (string.IsNullOrEmpty(sCreatedID))
            {
                WritingPermissionDocuments = bOldWritingPermissionDocuments;
                return false;
            }

            // remove test document
            m_pProvider.DeleteDocument(DocStorage.Instance.GetWorkDirPath(sPermissionPath, DocType.Project));
            WritingPermissionDocuments = bOldWritingPermissionDocuments;
            return true;
        }
        public ErrStatus AddRevitTypeDocument(string sOriginalFamilyPath, DsDocument oFamilyTypeDoc)
        {
            DsDocument oTypeDoc = null;
            if (DocType.Family != this.DocType)
                return ErrStatus.OK;
            if (string.IsNullOrEmpty(sOriginalFamilyPath))
                return ErrStatus.OK;

            // type file must exist in family folder - otherwise nothing to do
            string sSourceTypePath = Path.Combine(Path.GetDirectoryName(sOriginalFamilyPath), Path.GetFileNameWithoutExtension(sOriginalFamilyPath) + ".txt");
            if (!File.Exists(sSourceTypePath))
                return ErrStatus.OK;
            string sTypeFilePath = Path.Combine(Path.GetDirectoryName(WorkDirFilePath), Path.GetFileNameWithoutExtension(WorkDirFilePath) + ".txt");
            if (oFamilyTypeDoc != null)
            {
                // append to existent document
                oTypeDoc = oFamilyTypeDoc;
            }
            else
            {
                // create actual repository document
                oTypeDoc = DocStorage.Instance.CreateDocument(sTypeFilePath, DocType.RevitType);
                if (oTypeDoc == null)
                {
                    Logger.WriteError("Failed to create revit type document on ProjectWise");
                    return ErrStatus.Fail;
                }
                try
                {
                    System.IO.File.Copy(sSourceTypePath, sTypeFilePath, true);
                }
                catch (System.Exception)
                {
                    Logger.WriteError("Failed to update revit type file to working directory");
                    DocStorage.Instance.DeleteDocumentFromServer(oTypeDoc);
                    return ErrStatus.Fail;
                }
            }

            if (!m_pProvider.AddSatelliteDocument(DocumentODMAID, oTypeDoc.DocumentODMAID))
            {
                Logger.WriteError("Failed to add revit type document as satellite document");
                DocStorage.Instance.DeleteDocumentFromServer(oTypeDoc);
                return ErrStatus.Fail;
            }

            ErrStatus nStatus = (ErrStatus)m_pProvider.UnlockDocument(oTypeDoc.DocumentODMAID, true);
            if (nStatus != ErrStatus.OK)
            {
                Logger.WriteError("Failed to unlock revit type file on ProjectWise");
                DocStorage.Instance.DeleteDocumentFromServer(oTypeDoc);
                return nStatus;
            }
            else
            {
                oTypeDoc.IsReadOnly = true;
                oTypeDoc.Close();
            }
            return nStatus;
        }
        public bool CanBeOpenInRevit
        {
            get
            {
                return DocType.Project == DocType 
                    || DocType.Family == DocType
                    || DocType.ProjTemplate == DocType 
                    || DocType.BuildingComp == DocType;
            }
        }

        public long ServerLinksCount
        {
            get 
            {
                long nRetVal = 0;
                if (DocType.CentralFile == DocType || DocType.Project == DocType
                    || DocType.ProjTemplate == DocType || DocType.LocalCopy == DocType)
                {
                    string sRefsODMA = DocumentODMAID;
                    if (DocType.LocalCopy == DocType)
                        sRefsODMA = CentralFile.DocumentODMAID;

                    IDictionary<UInt64, PWIntegratorNet.PWProvider.ReferenceInformation> refs =
                        m_pProvider.GetDocumentReferences(sRefsODMA);

                    if (refs != null)
                        nRetVal = refs.Count;
                }

                return nRetVal;
            }
        }

        /// <summary>
        /// Free document from checkout state and close this document
        /// </summary>
        /// <returns></returns>
        public ErrStatus FreeAndClose()
        {
            ErrStatus nStatus = ErrStatus.OK;
            // stop polling
            StopPolling();
            StopReferencePolling();

            m_LocalReferenceCache = null;
            m_Polling = null;
            m_bRefPollingStopped = true;
            

            // if remote document - need file checking
            if (IsRemote)
            {
                // free checked out document
                if (!IsReadOnly)
                {
                    nStatus = (ErrStatus)m_pProvider.UnlockDocument(m_sDocumentODMAId, false);
                    IsReadOnly = true;
                }

                // if file is free - close 
                if (nStatus == ErrStatus.OK)
                {
                    if (m_pProvider.CloseDocument(WorkDirFilePath))
                        nStatus = ErrStatus.OK;
                    else
                        nStatus = ErrStatus.Fail;
                }
            }
            Dispose();
            return nStatus;
        }

        #region Permission files locking

        private static System.Threading.EventWaitHandle m_PermissionCheckinWaitHandle = new AutoResetEvent(false);
        private object m_oSynchLock = new object();
        private System.Threading.Thread m_oPermissionFileCheckInThread = null;
        private long m_lLastPermissionFileAccessTime;
        private long m_lLastPermissionFileCheckoutErrorTime = 0;

        private volatile bool m_bTerminatePermissionFileCheckInThread = false;
        /// <summary>
        /// Time of last active access to permission files of this central file
        /// </summary>
        public long LastPermissionFileAccessTime
        {
            get
            {
                long lTime;
                lock (this)
                {
                    lTime = m_lLastPermissionFileAccessTime;
                }

                return lTime;
            }
            set
            {
                lock (this)
                {
                    m_lLastPermissionFileAccessTime = value;
                }
            }
        }
        public long LastPermissionFileCheckoutErrorTime
        {
            get
            {
                return m_lLastPermissionFileCheckoutErrorTime;
            }
            set
            {
                m_lLastPermissionFileCheckoutErrorTime = value;
            }
        }
        /// <summary>
        /// function to check-in permission files from separate thread
        /// </summary>
        private void CheckinPermissions()
        {
            // reset the flag
            // if thread is started - this always means that there are accesses to the document
            m_bPermissionFilesWerentCheckedIn = false;

            int nCounter = 0;

            // 100 milliseconds
            int nSleepTime = (int)(TimeSpan.FromSeconds(1).TotalMilliseconds / 10);

            do
            {
                // wait
                Thread.Sleep(nSleepTime);

                // check if the file is busy once every 10 cycles to minimize CPU load
                if (nCounter == 0)
                {
                    Logger.WriteTrace("Permission file check in thread is waiting for inactivity for " + AppFilePath);

                    // if the file is busy - keep the time
                    if (ArePermissionDocumentsLocked())
                    {
                        LastPermissionFileAccessTime = DateTime.Now.Ticks;
                    }
                }
                nCounter++;

                if (10 == nCounter)
                    nCounter = 0;

                // if files are written - update the time
                if (WritingPermissionDocuments)
                {
                    LastPermissionFileAccessTime = DateTime.Now.Ticks;
                }

                // terminate thread
                if (m_bTerminatePermissionFileCheckInThread)
                {
                    PermissionsCheckinThreadStarted = false;
                    m_bTerminatePermissionFileCheckInThread = false;
                    m_bPermissionFilesWerentCheckedIn = true;
                    m_PermissionCheckinWaitHandle.Set();
                    return;
                }
            }
            while (DateTime.Now.Ticks - LastPermissionFileAccessTime < (long)(Configuration.BorrowingInactivityInterval * 10000000UL));

            bool bWritable = false;
            foreach (DsDocument pdoc in PermissionDocs)
            {
                if (pdoc.IsReadOnly)
                {
                    bWritable = true;
                    break;
                }
            }
            // if not inactive - the permission files are readonly
            // in ICS - the files can be readonly and the time is valid => no check in occurs
            if (!bWritable)
            {
                // delayed checkin required
                // check in permission files
                Logger.WriteTrace("Permission files check in started from special thread for " + AppFilePath + " (ID=" + this.DocID.ToString() + ")");

                // always leave local copy
                ErrStatus nStatus = CheckinPermissionDocuments(true, true);

                if (ErrStatus.OK != nStatus)
                {
                    Logger.WriteError("Error: can't check in permission files from special thread for " + AppFilePath + " (ID=" + this.DocID.ToString() + ")");
                }
            }
            else
            {
                Logger.WriteWarning("Permission files check in can't be started from special thread for " + AppFilePath + " (ID=" + this.DocID.ToString()+") because they are already checked in");
            }

            PermissionsCheckinThreadStarted = false;
            m_bTerminatePermissionFileCheckInThread = false;
            m_PermissionCheckinWaitHandle.Set();
        }

        /// <summary>
        /// starts permission file check in thread
        /// </summary>
        public void StartPermissionFileCheckInThread()
        {
            if (DocType.CentralFile != DocType)
                return;

            lock (m_oSynchLock)
            {
                if (m_bPermissionsCheckinThreadStarted)
                    return;
                else
                    m_bPermissionsCheckinThreadStarted = true;
            }

            // first checkin may be interrupted, so it's ok to reset this flag
            m_bTerminatePermissionFileCheckInThread = false;

            m_PermissionCheckinWaitHandle.Reset();
            m_oPermissionFileCheckInThread = new Thread(CheckinPermissions);
            m_oPermissionFileCheckInThread.Start();

            Logger.WriteTrace("Starting permission files check in thread for " + AppFilePath);
        }

        /// <summary>
        /// stops permission file check in thread
        /// </summary>
        public void StopPermissionFileCheckInThread()
        {
            if (DocType.CentralFile != DocType)
                return;

            if (!PermissionsCheckinThreadStarted)
                return;

            Logger.WriteTrace("Stopping permission files check in thread for " + AppFilePath);

            m_bTerminatePermissionFileCheckInThread = true;
            m_PermissionCheckinWaitHandle.WaitOne();
            Logger.WriteTrace("Permission files check in thread stopped for " + AppFilePath);
        }
        #endregion

        #region Permission Files Upgrade

        /// <summary>
        /// this flag indicates that permission files were not checked in (they were left checked out)
        /// </summary>
        public bool IsPermissionFilesWerentCheckedIn
        {
            get { return m_bPermissionFilesWerentCheckedIn; }
            set { m_bPermissionFilesWerentCheckedIn = value; }
        }


        
        /// <summary>
        /// checks if permission files set is complete
        /// </summary>
        /// <returns>true if file set is correct</returns>
        public bool CheckPermissionFilesIntegrity()
        {
            return CheckPermissionFilesIntegrity(true);
        }

        public bool CheckPermissionFilesIntegrity(bool skipEmptySetValidation)
        {
            if (DocType.CentralFile != DocType)
                return true;

            // store old flag - to prevent delayed checkin or recursive S/R
            bool bOldWritingPermissionDocuments = WritingPermissionDocuments;

            // if set is empty do nothing
            if (PermissionDocs.Count == 0 && skipEmptySetValidation)
                return true;

            // check count
            if (PermissionDocs.Count == PermissionFiles.Files.Length)
                return true;

            // suppress handling of backups
            WritingPermissionDocuments = true;

            // set is really broken - rebuild it
            bool bFound = false;
            foreach (string sPermissionFile in PermissionFiles.Files)
            {
                bFound = false;
                foreach (DsDocument pdoc in PermissionDocs)
                {
                    if (Path.GetFileName(pdoc.WorkDirFilePath).ToLower() == Path.GetFileNameWithoutExtension(WorkDirFilePath).ToLower() + "_" + sPermissionFile)
                    {
                        bFound = true;
                        break;
                    }
                }

                if (!bFound)
                {
                    // file path for permission services
                    string sFilePath = "", sFileName = "";
                    try
                    {
                        sFilePath = Path.GetDirectoryName(this.WorkDirFilePath) + "\\";
                        sFileName = Path.GetFileNameWithoutExtension(this.WorkDirFilePath) + "_";
                    }
                    catch (Exception)
                    {
                        Logger.WriteError("Failed to obtain permission files location");
                        WritingPermissionDocuments = bOldWritingPermissionDocuments;
                        return false;
                    }

                    // add new document         
                    DsDocument pServiceDoc = DocStorage.Instance.CreateDocument(Path.Combine(sFilePath, sFileName + sPermissionFile),
                        DocType.Permission);
                    if (pServiceDoc == null)
                    {
                        Logger.WriteError("Failed to create permission file on ProjectWise");
                        WritingPermissionDocuments = bOldWritingPermissionDocuments;
                        return false;
                    }

                    // when added as satellite - can be checked in one step along with Central File document
                    // repository copy is not filled with data
                    // when checked out first time directly - first command is new so no service documents are created

                    // add as satellite document
                    if (!m_pProvider.AddSatelliteDocument(this.DocumentODMAID, pServiceDoc.DocumentODMAID))
                    {
                        Logger.WriteError("Failed to add permission file as satellite document");
                        WritingPermissionDocuments = bOldWritingPermissionDocuments;
                        return false;
                    }

                    if (!pServiceDoc.UpdateServerCopy(false, ARecType.None))
                    {
                        Logger.WriteError("Failed to update server copy of permission file");
                        WritingPermissionDocuments = bOldWritingPermissionDocuments;
                        return false;
                    }

                    // if central file is checked in - check in the new permission file as well
                    if (IsReadOnly)
                        pServiceDoc.CheckIn(true, true, true, false);

                    PermissionDocs.Add(pServiceDoc);
                }
            }

            // restore previous flag
            WritingPermissionDocuments = bOldWritingPermissionDocuments;

            return true;
        }  
        #endregion

        #region UpdatePushAll

        public List<RefInfo> ServerDocumentRefInfo
        {
            get
            {
                // structure to return
                List<RefInfo> retval = new List<RefInfo>();

                // get all references
                IDictionary<UInt64, PWIntegratorNet.PWProvider.ReferenceInformation> refs = m_pProvider.GetDocumentReferences(this.DocumentODMAID);
                foreach (PWIntegratorNet.PWProvider.ReferenceInformation refinfo in refs.Values)
                {
                    RefInfo entry = new RefInfo(refinfo.ElementID);
                    entry.ReferenceODMAID = refinfo.DocumentODMAID;
                    entry.referenceGuid = refinfo.documentGuid;
                    entry.ReferencePath = m_pProvider.ODMAIDToLocalPath(refinfo.DocumentODMAID);
                    retval.Add(entry);
                }

                return retval;
            }
        }
        #endregion UpdatePushAll

        /// <summary>
        /// frees local copy file if it is not open in revit and then updates copy from repository
        /// must be called for local copy document only
        /// </summary>
        public void FreeAndReloadFromServer()
        {
            Logger.WriteTrace("Enter FreeAndReloadFromServer");
            DsDocument doc = this;
            if (DocType.LocalCopy == DocType && CentralFile != null)
                doc = CentralFile;

            bool bOldWritingPermissionDocuments = doc.WritingPermissionDocuments;
            doc.WritingPermissionDocuments = true;

            if (!doc.IsReadOnly)
            {
                m_pProvider.UnlockDocument(doc.m_sDocumentODMAId, false);
                doc.IsReadOnly = true;
            }

            if (IntPtr.Zero == doc.AppID)
            {
                doc.PurgeLocalCopy();
                if (DocType.CentralFile == doc.DocType)
                    foreach (DsDocument pdoc in doc.PermissionDocs)
                    {
                        pdoc.IsReadOnly = true;
                        pdoc.PurgeLocalCopy();
                    }

                doc.UpdateLocalCopy();
                if (DocType.CentralFile == doc.DocType)
                    doc.UpdateAllPermissionsDocumentsLocally(false);
            }

            doc.WritingPermissionDocuments = bOldWritingPermissionDocuments;

            Logger.WriteTrace("Leave FreeAndReloadFromServer");
        }
    }
}
