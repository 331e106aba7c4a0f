using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using PWIntegratorNet;
using System.Windows.Forms;
using System.Runtime.Serialization.Formatters.Soap;
using System.Threading;
using System.Net;

namespace DS
{
    [Serializable]
    //------------------------------------------------------------------------
    // Class: DS::DsDocument
    // Implements IDispose interface
    //------------------------------------------------------------------------

    public class DsDocument : IDisposable
    {

        // atomic document current status synchronization
        #region Permission File Checkin Thread Synchronization
        private static EventWaitHandle m_PermissionCheckinWaitHandle = new AutoResetEvent(false);
        #endregion
        // atomic document current status synchronization

        // document info
        #region Document Properties  
        public delegate void LocalCopySavingToCentralEventHandler(DsDocument localcopy, DsDocument centralfile);
        public delegate void WorksharedFileChangedEventHandler(DsDocument oChangedDoc);
        public delegate void WorksharedFileLockedEventHandler(DsDocument oChangedDoc, bool bIsLocked);
        public delegate void ReloadLatestEventHandler(Object sender, EventArgs e);
        internal delegate void SaveToCentralEventHandler(Object sender, EventArgs e);

        //Document Open in Revit
        public IntPtr AppID
        {
            get { return m_pAppID; }
            set { m_pAppID = value; }
        }

        // path to document open by Revit
        public string AppFilePath
        {
            get { return m_sAppFilePath; }
            set
            {
                m_sAppFilePath = value;
                string sWorkDir = DocStorage.Instance.GetWorkDirPath(m_sAppFilePath, m_eDocType);
                if (sWorkDir != "")
                {
                    m_sWorkDirFilePath = sWorkDir;
                }
            }
        }
        // local document ODMA ID
        public string DocumentODMAID
        {
            get { return m_sDocumentODMAId; }
            set { m_sDocumentODMAId = value; }
        }
        // ODMA ID of PW server
        // unloaded property implementation
        public string ServerMoniker
        {
            get
            {
                if (String.IsNullOrEmpty(m_sServerMoniker))
                {
                    m_sServerMoniker = m_pProvider.GetDocumentMoniker(DocumentODMAID);
                }

                return m_sServerMoniker;
            }
        }

        // unique document id
        public long DocID
        {
            get { return m_lDocID; }
            set { m_lDocID = value; }
        }

        // local file path
        public string WorkDirFilePath
        {
            get { return m_sWorkDirFilePath; }
            set
            {
                m_sWorkDirFilePath = value;
                string sAppPath = DocStorage.Instance.GetAppPath(m_sWorkDirFilePath, m_eDocType);
                if (sAppPath != "")
                {
                    m_sAppFilePath = sAppPath;
                }
            }
        }

        // if file is read only
        public bool IsReadOnly
        {
            get { return m_bIsReadOnly; }
            set { m_bIsReadOnly = value; }
        }

        // if file can be applied with write back operations
        public bool IsWritable
        {
            get
            {
                if (!m_bIsWritableChecked && !String.IsNullOrEmpty(m_sDocumentODMAId))
                {
                    m_bIsWritableChecked = true;
                    m_bIsWritable = m_pProvider.FileCanBeWritten(m_sDocumentODMAId);
                }
                return m_bIsWritable;
            }
        }

        // if file is open in Revit
        public bool IsOpenInRevit
        {
            get { return (AppID != IntPtr.Zero); }
        }

        // if file is remote
        public bool IsRemote
        {
            get { return m_bIsRemote; }
            set { m_bIsRemote = value; }
        }

        // if file is new for PW server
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

        public bool WritingPermissionDocuments
        {
            get { return m_bWritingPermissionDocuments; }
            set { m_bWritingPermissionDocuments = value; }
        }     

        public bool Disposed
        {
            get { return m_bDisposed; }
        }

        // document type
        public DocType DocType
        {
            get { return (m_eDocType); }
        }

        public event LocalCopySavingToCentralEventHandler LocalCopySavingToCentral;

        public void MakeCentral()
        {
            m_eDocType = DocType.CentralFile;
            Logger.WriteTrace("Document became Central File: " + AppFilePath);
        }

        // Maintained only for Central File
        // corresponds to strongly linked 
        internal ArrayList PermissionDocs
        {
            get { return m_PermissionDocs; }
        }

        public DsDocument CentralFile
        {
            get { return m_CentralFile; }
            set
            {
                if (this.DocType != DocType.LocalCopy)
                {
                    Logger.WriteWarning("Attempt to setup not central file to non local copy document");
                }
                if (value.DocType != DocType.CentralFile)
                {
                    Logger.WriteWarning("Attempt to setup not central file as central");
                }
                if (m_CentralFile != null)
                {
                    Logger.WriteError("Attempt to setup not central file to local copy where central file already set");
                    throw new Exception("Central file cannot be reassigned");
                }

                if (value != null)
                {
                    Logger.WriteTrace("Central file: " + value.AppFilePath + " is set for document: " + this.AppFilePath);
                }
                m_CentralFile = value;
                m_CentralFile.SaveToCentral += new SaveToCentralEventHandler(CentralFile_SaveToCentral);
                m_CentralFile.ReloadLatest += new ReloadLatestEventHandler(CentralFile_ReloadLatest);
            }
        }

        void CentralFile_ReloadLatest(object sender, EventArgs e)
        {
            using (Logger oLog = new Logger())
            {
            }
        }

        void CentralFile_SaveToCentral(object sender, EventArgs e)
        {
            Logger oLog = new Logger();
            
            try
            {
                if (this.DocType != DocType.LocalCopy)
                {
                    Logger.WriteError("allowed for local copy only");
                    throw new Exception("allowed for local copy only");
                }
                DsDocument oDoc = sender as DsDocument;
                if (oDoc == null || oDoc != this.CentralFile)
                {
                    Logger.WriteError("Wrong central file");
                    return;
                }
                if (LocalCopySavingToCentral != null)
                {
                    LocalCopySavingToCentral(this, oDoc);
                }
               
            }
            finally
            {
              if (oLog != null)
              {
                  oLog.Dispose();  
              }
            }
        }

        public bool PermissionsCheckinThreadStarted
        {
            get
            {
                bool bLocked = false;
                bool bThreadStarted = false;
                try
                {
                    Monitor.Enter(this.m_oSynchLock, ref bLocked);
                    bThreadStarted = this.m_bPermissionsCheckinThreadStarted;
                }
                finally
                {
                    if (bLocked)
                    {
                        Monitor.Exit(this.m_oSynchLock);
                    }
                }
                return bThreadStarted;
            }
            set
            {
                bool bLocked = false;
                try
                {
                    Monitor.Enter(this.m_oSynchLock, ref bLocked);
                    this.m_bPermissionsCheckinThreadStarted = value;
                }
                finally
                {
                    if (bLocked)
                    {
                        Monitor.Exit(this.m_oSynchLock);
                    }
                }
            }
        }

        #endregion

        // document info

        #region Document Actions

        public event DsDocument.WorksharedFileChangedEventHandler WorksharedFileChanged;
        public event DsDocument.WorksharedFileLockedEventHandler WorksharedFileLocked;

        // Writes chnages to central (PW)
        // Documents that are not Worksharing are written as single file
        // Central File and local copies for Worksharing documents write server copies of related sattelite permissions documents
        public bool UpdateServerCopy(bool bShowCommentDlg, ARecType RecType)
        {
            using (Logger oLog = new Logger())
            {
                if (IsReadOnly)
                {
                    return (false);
                }

                if (DocType == DocType.Permission)
                {
                    if (!UpdateCopyInWorkingDirectory())
                    {
                        Logger.WriteError("Cannot copy permission file " + WorkDirFilePath + " from application folder to PW workdir");
                        return false;
                    }
                }

                // update contents of permission files 
                // this is done only when central file is open in Revit 
                // because in this case permission file is being modified upon central save on disk
                // but not when document is not open (in this case there is no modification for permission file to update)
                if (DocType.CentralFile == DocType && !IsReadOnly && IsOpenInRevit)
                {
                    foreach (DsDocument oDoc in this.PermissionDocs)
                    {
                        // copy permission files from project folder to PW workdir
                        // before check in
                        oDoc.UpdateCopyInWorkingDirectory();
                    }
                }

                WritingPermissionDocuments = true;

                if (m_pProvider.UpdateServerCopy(WorkDirFilePath, bShowCommentDlg))
                {
                    AddAuditRecord(RecType);
                    Logger.WriteTrace("Document server copy updated: " + WorkDirFilePath);
                    WritingPermissionDocuments = false;
                    return (true);
                }

                Logger.WriteError("Updating server copy of " + WorkDirFilePath + " failed");
                WritingPermissionDocuments = false;
                return false;
               
            }

        }

        internal void FileUnlockTimeoutHandler(object sender, EventArgs args)
        {
            // trace warning
            string sMessage = String.Format(LocalizedStrings.CheckinError, this.AppFilePath);
            MessageBox.Show(DocStorage.Instance.AppWindow, sMessage, LocalizedStrings.GeneralDlgTitle);

            // delete file from diks (server does not allow to check in)
            DocStorage.Instance.DeleteDocument(this);

            // trace warning
            Logger.WriteTrace(sMessage);
        }


        private void Close(bool bLeaveCopy)
        {

            using (Logger oLog = new Logger())
            {
                
                StopPolling();
                StopReferencePolling();
                StopPermissionFileCheckInThread();

                m_LocalReferenceCache = null;
                m_Polling = null;
                m_bRefPollingStopped = true;

                if (IsRemote && DocStorage.Instance.IsLoggedIn)
                {
                    if (!IsReadOnly)
                    {
                        CheckIn(false, bLeaveCopy, false, false);
                    }
                    else
                    {
                        if (IsPermissionFilesWerentCheckedIn)
                        {
                            CheckinPermissionDocuments();
                        }
                        m_pProvider.CloseDocument(this.WorkDirFilePath);
                        // logical close and memory release in all cases (is w/ or w/o write)
                        Dispose();
                    }
                }
                else
                {
                    Dispose();
                }
            }
        }

        // close & handle document
        public void Close()
        {
            Close(false);
        }

        public void CloseLeaveCopy()
        {
            Close(true);
        }

        private void DisposeInternal()
        {
            try
            {
                if (m_bDisposingStarted)
                {
                    return;
                }
                m_bDisposingStarted = true;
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
                {
                    foreach (DsDocument oDoc in this.PermissionDocs)
                    {
                        oDoc.Close();
                    }
                }

                // for remote write-access files delegate deletion to 
                // delayed checkin performer
                if (IsReadOnly || !IsRemote)
                {
                    m_oDelayedCheckinPerformer = null;
                    // logical close and memory release in all cases
                    m_bDisposed = true;

                    // delete files from disks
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
        public void Dispose()
        {
            DisposeInternal();
        }

        // reference counted check in
        // when reference counter descends to zero check-in is performed

        public ErrStatus CheckIn(bool bSilent, bool bLeaveCopy, bool bForcedCheckIn, bool bWithComDlg)
        {
            using (Logger oLog = new Logger())
            {
                if (IsReadOnly)
                {
                    return (ErrStatus.Fail);
                }

                if (m_oDelayedCheckinPerformer != null)
                {
                    m_oDelayedCheckinPerformer.Stop();
                }

                if (DocType == DocType.Permission)
                {
                    // copy permission files from project folder to PW workdir
                    // before check in
                    if (!UpdateCopyInWorkingDirectory())
                    {
                        return (ErrStatus.Fail);

                    }

                    ErrStatus eUnlockResult = (ErrStatus)m_pProvider.UnlockDocument(DocumentODMAID, true);
                    if (eUnlockResult == ErrStatus.OK)
                    {
                        IsReadOnly = true;
                        Logger.WriteTrace("Document checked in: " + WorkDirFilePath);
                    }
                    else
                    {
                        Logger.WriteError("Document check in failed: " + WorkDirFilePath);
                    }

                    return eUnlockResult;
                }


                // update contents of permission files 
                // this is done only when central file is open in Revit 
                // because in this case permission file is being modified upon central save on disk
                // but not when document is not open (in this case there is no modification for permission file to update)
                if (DocType.CentralFile == DocType && !IsReadOnly && IsOpenInRevit)
                {
                    foreach (DsDocument oDoc in this.PermissionDocs)
                    {
                        // copy permission files from project folder to PW workdir
                        // before check in
                        oDoc.UpdateCopyInWorkingDirectory();
                    }
                }


                AppID = IntPtr.Zero;


                try
                {
                    FileStream fsCheckExclusive = File.Open(AppFilePath, FileMode.Open, FileAccess.Write, FileShare.None);

                    // check-in only if no open file streams                    
                    // if open file stream exists - do not perform check-in
                    // so that Revit can write its version 
                    // check-in will be performed on reload
                    if ((fsCheckExclusive != null) && (m_bDelayCheckIn == false))
                    {
                        fsCheckExclusive.Close();

                        // unlockDocument replaces a document but keeps a lock
                        // remains to decide if this can be a bug
                        // for now we use CheckIn from PWIntegratorNet

                        if (DocType.CentralFile == DocType)
                        {
                            WritingPermissionDocuments = true;
                        }


                        if (m_pProvider.CheckIn(WorkDirFilePath, true, bSilent, bWithComDlg))
                        {

                            Logger.WriteTrace("Document checked in: " + WorkDirFilePath);
                            if (DocType.CentralFile == DocType)
                            {
                                WritingPermissionDocuments = false;
                                foreach (DsDocument oDoc in this.PermissionDocs)
                                {
                                    oDoc.IsReadOnly = true;
                                }


                            }
                            IsReadOnly = true;

                            // check-in properly finished - run remaining document closing logic
                            if (bLeaveCopy)
                            {
                                if (DocType.CentralFile == DocType)
                                {
                                    bool bIsLoadedFile = false;
                                    bool bLoadResult = false;
                                    // reload Central File by opening it with write lock               
                                    m_pProvider.OpenDocumentReadWrite(DocumentODMAID, ref bIsLoadedFile, true, ref bLoadResult, false);
                                    DoCentralFileCheckin(true);
                                }
                                else
                                {
                                    if (m_pProvider.OpenDocumentReadonly(DocumentODMAID, false) != "")
                                    {
                                        return ErrStatus.OK;
                                    }
                                    return (ErrStatus.Fail);
                                }
                            }
                            else
                            {

                                // logical close and memory release in all cases
                                Dispose();
                            }
                            return ErrStatus.OK;
                        }
                        else
                        {
                            Logger.WriteError("Check in failed for " + WorkDirFilePath);
                            
                            // server check-in failed (e.g. user checked the file out from DMS while it's open in Revit)
                            // mark writable with no write lock (and stop watchers)
                            // so that further document operations work in PW Read only mode
                            // forced close and memory release

                            if (DocType.CentralFile == DocType)
                            {
                                foreach (DsDocument oDoc in this.PermissionDocs)
                                {
                                    oDoc.IsReadOnly = true;
                                    oDoc.Dispose();
                                }

                                this.PermissionDocs.Clear();

                                WritingPermissionDocuments = false;
                            }

                            IsReadOnly = true;

                            return ErrStatus.Fail;
                        }

                    }
                    else
                    {
                        // disk file is being written by Revit - delayed check in
                        if (fsCheckExclusive != null)
                        {
                            fsCheckExclusive.Close();
                        }
                        m_bDelayCheckIn = false;
                        if (!bForcedCheckIn)
                        {
                            Logger.WriteTrace("Checkin delayed for: " + AppFilePath);
                            m_oDelayedCheckinPerformer.Start(bSilent, bLeaveCopy);
                            return (ErrStatus.OK);
                        }
                    }
                }
                catch
                {
                    // file in use by Revit or other process - delayed check in
                    m_bDelayCheckIn = false;
                    if (!bForcedCheckIn)
                    {
                        m_oDelayedCheckinPerformer.Start(bSilent, bLeaveCopy);
                        Logger.WriteTrace("Started delayed check in of " + WorkDirFilePath);
                        return (ErrStatus.OK);
                    }
                }
                Logger.WriteError("Check in failed for " + WorkDirFilePath);
                return (ErrStatus.Fail);

            }
        }


        // lock and check out document
        public ErrStatus LockDocument()
        {
            using (Logger oLog = new Logger())
            {
                ErrStatus lpsResult = ErrStatus.Fail;

                // this block affects only for Central File
                // Followign are processed:
                // 1) temporary PW flags for permission files
                // 2) local copy of permission files
                // 3) permission files themselves
                // 4) updating reference cache
                if (DocType.CentralFile == DocType)
                {
                    bool bWriting = WritingPermissionDocuments;

                    WritingPermissionDocuments = true;
                    string asFlags = "";

                    // check out satellite permission files
                    if (!m_pProvider.UpdateLocalCopy(DocumentODMAID, ref asFlags, true))
                    {
                        WritingPermissionDocuments = bWriting;
                        Logger.WriteError("Failed to copy out document: " + DocumentODMAID);
                        return ErrStatus.Fail;
                    }

                    // update document lock
                    lpsResult = (ErrStatus)m_pProvider.LockDocument(DocumentODMAID);
                    if (lpsResult != ErrStatus.OK)
                    {
                        WritingPermissionDocuments = bWriting;
                        Logger.WriteError("Failed to checkout document: " + DocumentODMAID);
                        return (lpsResult);
                    }
                    m_pProvider.UpdateReferenceCache(DocumentODMAID);

                    // process permission documents
                    foreach (DsDocument oDoc in this.PermissionDocs)
                    {
                        oDoc.UpdateCopyInApplicationDirectory();
                        oDoc.IsReadOnly = false;
                    }

                    IsReadOnly = false;

                    // process checkout for Central File
                    this.WorksharedFileLocked(this, true);
 
                    WritingPermissionDocuments = bWriting;
                    Logger.WriteTrace("Document checked out: " + WorkDirFilePath);
                }
                else if (IsReadOnly)
                {
                    // check-out remaining files
                    lpsResult = (ErrStatus)m_pProvider.LockDocument(DocumentODMAID);
                    if (lpsResult == ErrStatus.OK)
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
                {
                    return ErrStatus.OK;
                }

                return lpsResult;
            }
        }

        private bool UpdateCopyInWorkingDirectory()
        {
            if (DocType != DocType.Permission)
            {
                throw new Exception("Invalid document type");
            }
            try
            {

                Directory.CreateDirectory(Path.GetDirectoryName(WorkDirFilePath));
                File.Copy(AppFilePath, WorkDirFilePath, true);
                Logger.WriteTrace(WorkDirFilePath + " copied from application folder to PW workdir");
            }
            catch (Exception e)
            {
                Logger.WriteTrace("Copying file " + WorkDirFilePath + " from application folder to PW workdir failed because " + e.Message);
                return (false);
            }
            return (true);
        }

        private bool UpdateCopyInApplicationDirectory()
        {
            if (DocType != DocType.Permission)
            {
                throw new Exception("Invalid document type");
            }
            try
            {
                Directory.CreateDirectory(Path.GetDirectoryName(AppFilePath));
                File.Copy(WorkDirFilePath, AppFilePath, true);
                Logger.WriteTrace(WorkDirFilePath + " copied from PW workdir to application folder");
            }
            catch (Exception e)
            {
                Logger.WriteError("Copying file " + WorkDirFilePath + " from PW workdir to application folder failed because " + e.Message);
                return (false);
            }
            return (true);
        }

        public bool PurgeLocalCopy()
        {
            if (IsReadOnly && m_pProvider.PurgeDocumentCopy(DocumentODMAID))
            {
                Logger.WriteTrace("Document local copy purged for: " +  AppFilePath);
                return true;
            }
            return false;
        }


        // removes backup files of the Central File that have no counterpart
        // in the local copy backup folder and are not permission files
        public void UpdateBackups()
        {
            if (DocType != DocType.LocalCopy)
            {
                return;
            }

            Logger.WriteTrace("Updating backup folder for " + this.AppFilePath);

            bool bFlagState = WritingPermissionDocuments;
            WritingPermissionDocuments = true;

            string sBACKUPDirPath = Path.GetDirectoryName(AppFilePath) + "\\" + Path.GetFileNameWithoutExtension(AppFilePath) + "_backup";
            Logger.WriteTrace("Local copy backup folder: " + sBACKUPDirPath);
            string sCFBACKUPDirPath = Path.GetDirectoryName(CentralFile.AppFilePath) + "\\" + Path.GetFileNameWithoutExtension(CentralFile.AppFilePath) + "_backup";
            Logger.WriteTrace("Central File backup folder: " + sCFBACKUPDirPath);

            // process only if both directories exist
            if (!Directory.Exists(sBACKUPDirPath) || !Directory.Exists(sCFBACKUPDirPath))
            {
                Logger.WriteWarning("One of backup directories does not exist");
                WritingPermissionDocuments = bFlagState;
                return;
            }

            string[] afnLocalCopyBACKUPfiles = Directory.GetFiles(sBACKUPDirPath);
            string[] afnCfBACKUPfiles = Directory.GetFiles(sCFBACKUPDirPath);

            ArrayList alLocalCopyFilesToPreserve = new ArrayList(0);

            foreach (string sFileToAdd in afnLocalCopyBACKUPfiles)
            {
                alLocalCopyFilesToPreserve.Add(Path.GetFileName(sFileToAdd).ToLower());
            }
            ArrayList alPermissionFilesToPreserve = new ArrayList(0);
            alPermissionFilesToPreserve.AddRange(PermissionFiles.Files);

            // process each backup file from Central File directory
            foreach (string sCFBackupFile in afnCfBACKUPfiles)
            {
                string sBackupFileName = Path.GetFileName(sCFBackupFile).ToLower();

                if (alLocalCopyFilesToPreserve.Contains(sBackupFileName) || alPermissionFilesToPreserve.Contains(sBackupFileName) || (Path.GetExtension(sBackupFileName) == ".slog"))
                {
                    continue;
                }
                // delete single CF backup file if we failed to find same file in local copy backup folder
                // or same permission file
                try
                {
                    File.Delete(sCFBACKUPDirPath + "\\" + sBackupFileName);
                    Logger.WriteTrace("Backup file deleted: " + sBackupFileName);
                }
                catch
                {
                    Logger.WriteError("Backup file delete error: " + sBackupFileName);
                }
            }

            WritingPermissionDocuments = bFlagState;
        }

        // add new audit record
        public void AddAuditRecord(ARecType RecType)
        {
            using (Logger oLog = new Logger())
            {
                string sActionRecord = "";
                switch (RecType)
                {
                    case ARecType.None:
                        return;
                    case ARecType.CreateLC:
                        sActionRecord = String.Format(LocalizedStrings.CreateLCAuditRec, System.Net.Dns.GetHostName());
                        break;
                    case ARecType.LoadFromCF:
                        sActionRecord = String.Format(LocalizedStrings.LoadFromCFAuditRec, System.Net.Dns.GetHostName());
                        break;
                    case ARecType.SaveToCF:
                        sActionRecord = String.Format(LocalizedStrings.SaveToCFAuditRec, System.Net.Dns.GetHostName());
                        break;
                    case ARecType.CreateCF:
                        sActionRecord = String.Format(LocalizedStrings.CreateCFAuditRec, System.Net.Dns.GetHostName());
                        break;
                }
                m_pProvider.AddAuditRecord(DocumentODMAID, sActionRecord);
            }
        }

        // reference counted save locally
        // when reference counter descends to zero save command is transmitted to PW
        public bool SaveLocally()
        {
            using (Logger oLog = new Logger())
            {
                // unload PW provider for local file
                if (!IsRemote)
                {
                    SaveReferencesAttachedLocally();
                    return (true);
                }

                // remote - apply PW command
                return (m_pProvider.SaveDocument(DocumentODMAID));

            }
        }

        internal bool DeleteFromServer()
        {
            using (Logger oLog = new Logger())
            {
                Dispose();
                return (m_pProvider.DeleteDocument(WorkDirFilePath));
            }
        }

        public bool CheckPermissionDocumentsExist(out bool bPermSetIsCorrupted)
        {
            bPermSetIsCorrupted = false;
            string sPermissionLocation = "";
            string sPrefix = "";
            try
            {
                sPermissionLocation = Path.GetDirectoryName(WorkDirFilePath) + "\\";
                sPrefix = Path.GetFileNameWithoutExtension(WorkDirFilePath) + "_";
            }
            catch (Exception)
            {
                // failed to parse path
                Logger.WriteError("CheckPermissionDocumentsExist: Failed to obtain permission files location");
                return false;
            }
            int nCount = 0;
            foreach (string sPermissionDocSuffix in PermissionFiles.Files)
            {

                // reload permission document
                string sPermissionDocPath = Path.Combine(sPermissionLocation, sPrefix + sPermissionDocSuffix);
                if (DocStorage.Instance.IsDocumentExists(sPermissionDocPath))
                {
                    nCount++;
                }

            }

            bPermSetIsCorrupted = (PermissionFiles.Files.Length != nCount) && (nCount != 0);
            return (nCount > 0);
        }
        
        // permission documents can be initialized on both download from PW and upload on PW
        public bool InitializePermissionDocuments(bool CreateNewDocumentsonDMS)
        {
            using (Logger oLog = new Logger())
            {
                // no reinitialization is required
                if (PermissionDocs.Count > 0)
                {
                    return (true);
                }
                
                string sPermissionLocation = "";
                string sPrefix = "";
                try
                {
                    sPermissionLocation = Path.GetDirectoryName(WorkDirFilePath) + "\\";
                    sPrefix = Path.GetFileNameWithoutExtension(WorkDirFilePath) + "_";
                }
                catch (Exception)
                {
                    // failed to parse path
                    Logger.WriteError("InitializePermissionDocuments: Failed to obtain permission files location");
                    return false;
                }

               
                // initialize flag
                bool WritingPermissionDocumentsOld = this.WritingPermissionDocuments;
                this.WritingPermissionDocuments = true;

                // add/download each permission document
                foreach (string sPermissionDocSuffix in PermissionFiles.Files)
                {
                    DsDocument oPermissionDoc = null;
                    // reload permission document
                    string sOpenedFilePath = "";
                    string sPermissionDocODMAID = "";
                    string sPermissionDocPath = "";
                    if (CreateNewDocumentsonDMS)
                    {
                        oPermissionDoc = DocStorage.Instance.CreateDocument(sPermissionLocation + sPrefix + sPermissionDocSuffix, DocType.Permission);
                        if (oPermissionDoc == null)
                        {
                            Logger.WriteError("Failed to create permission file on ProjectWise");
                            this.WritingPermissionDocuments = WritingPermissionDocumentsOld;
                            return false;
                        }
                    }
                    else
                    {
                        sPermissionDocPath = Path.Combine(sPermissionLocation, sPrefix + sPermissionDocSuffix);
                        if (DocStorage.Instance.OpenDocumentReadOnly(sPermissionDocPath, ref sOpenedFilePath, ref sPermissionDocODMAID, true))
                        {
                            oPermissionDoc = DocStorage.Instance.CreateDSDocument(DocType.Permission);
                            oPermissionDoc.WorkDirFilePath = sPermissionDocPath;
                            oPermissionDoc.IsReadOnly = true;
                            oPermissionDoc.IsRemote = true;
                            oPermissionDoc.DocumentODMAID = sPermissionDocODMAID;
                            oPermissionDoc.UpdateCopyInApplicationDirectory();
                        }
                        else if (!DocStorage.Instance.IsDocumentExists(sPermissionDocPath))
                        {
                            // Permission file does not exist on server
                            // no need to create new file as it should be downloaded using PW Integrator
                            // here we just shows a warning and don't proceed with failure
                            // in the latter case document should be upgraded
                            Logger.WriteWarning("Permission file " + Path.GetFileName(sPermissionDocPath) + " does not exist on server, upgrade required");
                            continue;
                        }
                    }
                   
                    if (oPermissionDoc != null)
                    {
                        // add permission doc to list of related permission docs
                        PermissionDocs.Add(oPermissionDoc);
                        // add satellite permission doc
                        if (CreateNewDocumentsonDMS)
                        {
                            if (!m_pProvider.AddSatelliteDocument(DocumentODMAID, oPermissionDoc.DocumentODMAID))
                            {
                                Logger.WriteError("Failed to add permission file as satellite document");
                                this.WritingPermissionDocuments = WritingPermissionDocumentsOld;
                                return false;
                            }
                        }
                    }
                    else
                    {
                        // failure
                        Logger.WriteWarning("Cannot initialize permission file: " + sPermissionDocSuffix + " for central file: " + sPrefix);
                        this.WritingPermissionDocuments = WritingPermissionDocumentsOld;
                        return false;
                        
                    }
                }

                // return flag teration to saved value
                this.WritingPermissionDocuments = WritingPermissionDocumentsOld;

                return true;
            }
            
        }

       
        public void StartPolling(bool bRestart)
        {
            if (this.DocType != DocType.CentralFile)
            {
                throw new Exception("Attempt to start polling for non-Central File");
            }

            if (m_bDisposed || (m_Polling == null))
            {
                Logger.WriteWarning("Attempt to start polling for disposed document " + this.AppFilePath);
                return;
            }

           
            m_Polling.Stop();
            if (bRestart)
            {
                m_Polling.Clear();
            }
            if (m_Polling.IsEmpty())
            {
                if (Configuration.CentralFilePollingInterval > 0)
                {
                    if (Configuration.NotifyOwnershipChanged)
                    {
                        m_Polling.AddDocument(this.WorkDirFilePath);
                        foreach (DsDocument oPermDoc in this.PermissionDocs)
                        {
                            m_Polling.AddDocument(oPermDoc.WorkDirFilePath);
                        }
                    }
                    else
                    {
                        Logger.WriteTrace("Notifications for Central File operations on server are disabled for " + this.AppFilePath);
                        return;
                    }
                }
                else
                {
                    Logger.WriteTrace("Central File polling is disabled for " + this.AppFilePath);
                    return;
                }
            }
            m_Polling.Start();
            Logger.WriteTrace("Polling started for " + this.AppFilePath);
        }

        public void ScheduleCentralFileCheckin()
        {
            if (this.DocType != DocType.CentralFile)
            {
                Logger.WriteError("ScheduleCentralFileCheckin for non central file");
            }
            Logger.WriteTrace("CentralFile checkin is scheduled");
            m_centralFileCheckinScheduled = true;
        }

        // performs safe checkin
        public ErrStatus DoCentralFileCheckin(bool bSaveChanges)
        {
            using (Logger oLog = new Logger())
            {

                ErrStatus checkinResult = ErrStatus.Fail;
                if (this.DocType != DocType.CentralFile)
                {
                    Logger.WriteError("DoCentralFileCheckin for non central file");
                    return checkinResult;
                }

                WritingPermissionDocuments = true;
                
                // just copy all permission docs changes
                // they are possibly modified after Central File save (in this case flags are changed after SaveAs)
                // or updated upon successful ReloadLatest operation on the Central File
                // when the Central File is not checked out no permission files are modified
                checkinResult = CheckinPermissionDocuments(true, bSaveChanges);

                // not processed further if these is an error on permission files checkin
                if (checkinResult != ErrStatus.OK)
                {
                    Logger.WriteError("Central File check in failed - permission files can not be checked in");
                    WritingPermissionDocuments = false;
                    return checkinResult;
                }
                WritingPermissionDocuments = false;
                // mark that central file was successfully checked in
                IsPermissionFilesWerentCheckedIn = false;
                // check in Central File itself
                checkinResult = (ErrStatus)m_pProvider.UnlockDocument(this.DocumentODMAID, bSaveChanges);

                if (checkinResult == ErrStatus.OK)
                {
                    IsReadOnly = true;
                    Logger.WriteTrace("Central File has been checked in");
                    m_centralFileCheckinScheduled = false;

                    // process checkIn from remote janitor
                    this.WorksharedFileLocked(this, false);
                }
                else
                {
                    Logger.WriteError("Central File check in failed");
                }

                return checkinResult;
            }
        }

        // Performs save for CF from local copy and does additional CF checkin if needed (with care for possibly unsaved changes: user is asked to save changes)
        internal event SaveToCentralEventHandler SaveToCentral;

        private void logWatcher_SaveToCentral(object obj)
        {
            using (Logger oLog = new Logger())
            {

                if (SaveToCentral != null)
                {
                    SaveToCentral(this, null);
                }
                if (m_centralFileCheckinScheduled)
                {
                    // do checkin triggered by remotely released lock
                    DoCentralFileCheckin(true);
                }
            }
        }

        // performs safe checkin
        public event ReloadLatestEventHandler ReloadLatest;

        private void logWatcher_ReloadLatest(object obj)
        {
            using (Logger oLog = new Logger())
            {
                Logger.WriteTrace("Reload latest for central file");
                if (ReloadLatest != null)
                {
                    ReloadLatest(this, null);
                }
            }
        }


        private void StopPolling()
        {
            if (m_Polling != null)
            {
                m_Polling.Stop();
                Logger.WriteTrace("Polling stopped for " + this.WorkDirFilePath);
            }
            else
            {
                Logger.WriteTrace("Polling already stopped for " + this.WorkDirFilePath);
            }
        }

        void Polling_documentChanged(object sender, PWPollingSet.DocumentChangedEventArgs e)
        {
            Logger.WriteTrace("Document " + e.OdmaID + " has been changed on server");
            if (e.OdmaID == this.DocumentODMAID && this.WorksharedFileChanged != null)
            {
                this.WorksharedFileChanged(this);
            }
            else
            {
                foreach (DsDocument oDoc in this.PermissionDocs)
                {
                    if (e.OdmaID == oDoc.DocumentODMAID && this.WorksharedFileChanged != null)
                    {
                        this.WorksharedFileChanged(oDoc);
                        break;
                    }
                   
                }
            }
        }

        // Downloads server version of file to local copy
        public bool UpdateLocalCopy()
        {
            if (!IsRemote)
            {
                return false;
            }

            // update transient flag
            bool writingIsPossible = WritingPermissionDocuments;
            WritingPermissionDocuments = true;

            string outArg = "";
            bool bResult = (m_pProvider.UpdateLocalCopy(DocumentODMAID, ref outArg, true));
            // restore transient flag
            WritingPermissionDocuments = writingIsPossible;

            Logger.WriteTrace("Updated local copy of " + this.WorkDirFilePath + " with result " + bResult.ToString());
            return bResult;
        }

        public void UpdateAllPermissionsDocumentsOnDms(bool bLeaveCheckedOut, bool bPullCopiesFromAppDir)
        {
            if (this.DocType != DocType.CentralFile)
            {
                throw new Exception("Attempt to start updating server copy of permission files for non-Central File");
            }
            Logger.WriteTrace("Started updating server copy of permission files for Central File " + WorkDirFilePath);
            try
            {
                StopPolling();

                // process read only permission documents
                // log warning in case if checkout of file failed
                foreach (DsDocument oPermissionDoc in PermissionDocs)
                {
                    // doc must be checked out in order to be modified on server
                    if (!(oPermissionDoc.IsReadOnly && oPermissionDoc.LockDocument() != ErrStatus.OK))
                    {
                        // if document is check out for edit just update it
                        // otherwise lock to update and unlock in else block         
                        if (bPullCopiesFromAppDir)
                        {
                            oPermissionDoc.UpdateCopyInWorkingDirectory();
                        }
                        if (bLeaveCheckedOut)
                        {
                            if (!oPermissionDoc.UpdateServerCopy(false, ARecType.None))
                            {
                                Logger.WriteError("Cannot update server copy of " + oPermissionDoc.AppFilePath);
                            }
                        }
                        else
                        {
                            if (oPermissionDoc.CheckIn(true, true, false, false) != ErrStatus.OK)
                            {
                                Logger.WriteError("Cannot check in " + oPermissionDoc.AppFilePath);
                            }
                        }
                    }
                    else
                    {
                        Logger.WriteError("Cannot check out " + oPermissionDoc.AppFilePath);
                    }
                }
            }
             catch (Exception oException)
             {
                 Logger.WriteError("UpdateAllPermissionsDocumentsOnDms failed: " + oException.ToString());
             }
            finally
            {
                StartPolling(false);
            }
            Logger.WriteTrace("Ended updating server copy of permission files for Central File " + WorkDirFilePath);
        }

        public bool UpdateAllPermissionsDocumentsLocally(bool bUpdateLocalCopy)
        {
            if (this.DocType != DocType.CentralFile)
            {
                throw new Exception("Attempt to start updating permission files from server for non-Central File");
            }
            Logger.WriteTrace("Started updating permission files from server for Central File " + WorkDirFilePath);
            
            bool result = true;
            bool bFlagValue = WritingPermissionDocuments;
            try
            {
                StopPolling();
                WritingPermissionDocuments = true;
                // process read only permission documents
                // log warning in case if checkout of file failed
                foreach (DsDocument oPermissionDoc in PermissionDocs)
                {
                    if (oPermissionDoc.IsReadOnly)
                    {
                        // update local copy as long as we don't have working permission document
                        // only if local copy update is permitted
                        if (bUpdateLocalCopy && !oPermissionDoc.UpdateLocalCopy())
                        {
                            Logger.WriteError("Cannot update local copy of " + oPermissionDoc.WorkDirFilePath);
                            result = false;
                            break;
                        }

                        // updated document from local copy in application folder

                        if (!oPermissionDoc.UpdateCopyInApplicationDirectory())
                        {
                            Logger.WriteError("Cannot copy " + oPermissionDoc.WorkDirFilePath + " from working directory to application directory");
                            result = false;
                            break;
                        }
                    }
                }
            }   
            catch (Exception oException)
            {
                Logger.WriteError("Updating permission files from server for Central File failed: " + oException.ToString());
                result = false;
            }
             finally
             {
                 StartPolling(false);
                 WritingPermissionDocuments = bFlagValue;
             }
            Logger.WriteTrace("Ended updating permission files from server for Central File " + WorkDirFilePath);
            return result;
        }

        public ErrStatus CheckoutPermissionDocuments()
        {
            Logger.WriteTrace("Starting check out of permission files for Central File " + AppFilePath);
            StopPolling();

            // Detect locally modified permission docs and purge them
            bool bFlagState = WritingPermissionDocuments;

            WritingPermissionDocuments = true;
            foreach (DsDocument oDoc in this.PermissionDocs)
            {
                bool bIsModified = false;
                // is permission doc is read only and locally updated
                if (oDoc.IsReadOnly && m_pProvider.IsDocumentModifiedLocally(oDoc.DocumentODMAID, out bIsModified))
                {
                    // if modifications have been done locally
                    if (bIsModified)
                    {
                        Logger.WriteTrace("Locally modified permission file is purged: " + oDoc.WorkDirFilePath);
                        // just purge them
                        oDoc.PurgeLocalCopy();
                    }
                }
            }

            // check out permission files and update master model
            ErrStatus lpsResult = ErrStatus.Fail;

            lpsResult = (ErrStatus)m_pProvider.LockSatellites(DocumentODMAID);
            // abort on failure
            if (lpsResult != ErrStatus.OK)
            {
                WritingPermissionDocuments = bFlagState;
                Logger.WriteError("Permission files check out failed for Central File " + AppFilePath);
                return lpsResult;
            }

            // update flags in all permission files
            // update app folder copies of permission files
            foreach (DsDocument oDoc in this.PermissionDocs)
            {
                oDoc.UpdateCopyInApplicationDirectory();
                oDoc.IsReadOnly = false;
            }

            Logger.WriteTrace("Ended check out of permission files for Central File " + AppFilePath);

            // process checkout for Central File
            WorksharedFileLocked((DsDocument)PermissionDocs[0], true);

            WritingPermissionDocuments = bFlagState;
            return lpsResult;
        }

        // checkin copies permission documents from local working dir to PW and unlocks them with changes
        public ErrStatus CheckinPermissionDocuments()
        {
            return CheckinPermissionDocuments(false, true);
        }

        // checkin permission documents 
        // can ignore all errors and continue
        public ErrStatus CheckinPermissionDocuments(bool bIgnoreErrors, bool bUpdateToWorkDir)
        {
            Logger.WriteTrace("Starting check in of permission files for Central File " + AppFilePath);
            bool bAreCheckedIn = true;
            // if permission documents are already checked in
            // do not bother
            foreach (DsDocument oDoc in PermissionDocs)
            {
                if (!oDoc.IsReadOnly)
                {
                    bAreCheckedIn = false;
                    break;
                }
            }
            if (bAreCheckedIn)
            {
                Logger.WriteTrace("Permission files for Central File " + AppFilePath + " are already checked in");
                m_bPermissionFilesWerentCheckedIn = false;
                return ErrStatus.OK;
            }


            if (bUpdateToWorkDir)
            {
                // first of all we need to copy files from application directory
                foreach (DsDocument oDoc in this.PermissionDocs)
                {
                    oDoc.UpdateCopyInWorkingDirectory();
                }
            }
            // check in permission files and update master model
            ErrStatus lpsResult = ErrStatus.Fail;

            lpsResult = (ErrStatus)m_pProvider.UnlockSatellites(DocumentODMAID, true);


            // either successfull result of forced operation
            if ((lpsResult != ErrStatus.OK) && !bIgnoreErrors)
            {
                Logger.WriteError("Permission files check in failed for Central File " + AppFilePath);
            }
            else
            {
                foreach (DsDocument oDoc in this.PermissionDocs)
                {
                    oDoc.IsReadOnly = true;
                }
                StartPolling(false);
                // process checkIn from local User
                WorksharedFileLocked((DsDocument)PermissionDocs[0], false);
                Logger.WriteTrace("Ended check in of permission files for Central File " + AppFilePath);
            }

            m_bPermissionFilesWerentCheckedIn = false;

            return lpsResult;
        }

        public ErrStatus FreePermissionDocuments()
        {
            Logger.WriteTrace("Starting freeing of permission files for Central File " + AppFilePath);


            ErrStatus lpsResult = ErrStatus.Fail;

            lpsResult = (ErrStatus)m_pProvider.UnlockSatellites(DocumentODMAID, false);


            // either successfull result of forced operation
            if (lpsResult != ErrStatus.OK)
            {
                Logger.WriteError("Permission files freeing failed for Central File " + AppFilePath);
            }
            else
            {
                foreach (DsDocument oDoc in this.PermissionDocs)
                {
                    oDoc.IsReadOnly = true;
                }
                StartPolling(false);
                // process checkIn from local User
                WorksharedFileLocked((DsDocument)PermissionDocs[0], false);
                Logger.WriteTrace("Ended freeing of permission files for Central File " + AppFilePath);
            }

            return lpsResult;
        }

        public string GetOwnerName(bool bCheckSatellites)
        {
            using (Logger oLog = new Logger())
            {
                string sOwnerScondary = "";
                string sOwnerPrimary = m_pProvider.GetDocumentOwner(this.DocumentODMAID);
                // get satellites owner name
                if (bCheckSatellites)
                {
                    sOwnerScondary = GetPermissionDocumentsOwnerName();
                }
                if (!String.IsNullOrEmpty(sOwnerScondary) && (sOwnerScondary.ToLower() != DocStorage.Instance.UserName.ToLower()))
                {
                    sOwnerPrimary = sOwnerScondary;
                }

                return sOwnerPrimary;
            }
        }

        public string GetPermissionDocumentsOwnerName()
        {
            using (Logger oLog = new Logger())
            {
                // this is only applicable for Central File
                if (this.PermissionDocs.Count == 0)
                {
                    return "";
                }

                string sCurrentUserName = DocStorage.Instance.UserName.ToLower();
                string sPermDocOwner = "";
                // loop through the list of permission documents and find if any of them is checked out
                string sOwnerName = "";


                foreach (DsDocument oDoc in this.PermissionDocs)
                {
                    // skip write permitted documents
                    sOwnerName = oDoc.GetOwnerName(false);
                    if (!String.IsNullOrEmpty(sOwnerName))
                    {
                        sPermDocOwner = sOwnerName;
                        // break from the loop if user name != current user
                        if (sPermDocOwner.ToLower() != sCurrentUserName)
                        {
                            break;
                        }
                    }
                }
                return sPermDocOwner;
            }
        }

        // checks if document is not locked by application process
        private bool IsLockedByApplication()
        {
            // document closed is not locked
            if (File.Exists(AppFilePath))
            {
                // try to open document stream for reading
                // if document is locked then exception is thrown
                try
                {
                    // we need to close the file afterwards otherwise it will be asummed that the file is locked by user
                    // thus using File.Open instead of File.OpenRead
                    // the latter case may causea bug
                    FileStream fsExclusive = File.Open(AppFilePath, FileMode.Open, FileAccess.Write, FileShare.None);
                    // no exception but not locked:
                    if (fsExclusive != null)
                    {
                        fsExclusive.Close();
                        return (false);
                    }
                }
                catch
                {
                }
            }
            return (true);
        }

        internal bool ArePermissionDocumentsLocked()
        {
            // allowed for Central File docs only
            if (this.DocType != DocType.CentralFile)
            {
                Logger.WriteError("Invalid document type passed to ArePermissionDocumentsLocked");
            }

            // initialize flag
            bool WritingPermissionDocumentsOld = this.WritingPermissionDocuments; 
            this.WritingPermissionDocuments = true;

            foreach (DsDocument oPermissionDoc in PermissionDocs)
            {
                if (oPermissionDoc.IsLockedByApplication())
                {
                    this.WritingPermissionDocuments = WritingPermissionDocumentsOld;
                    return (true);
                }
            }
            this.WritingPermissionDocuments = WritingPermissionDocumentsOld;
            return (false);
        }
        #endregion
        // document actions

        // reference control
        #region Reference Control
        public RefInfo GetRefInfoFromLocalRefSetToAdd(UInt64 RefElmId)
        {
            if (m_LocalReferenceCache == null || m_LocalReferenceCache.ReferencesToAdd == null)
            {
                return null;
            }
            return (m_LocalReferenceCache.ReferencesToAdd[RefElmId] as RefInfo);
        }

        private string GetReferenceAttachedLocallyFileName()
        {
            return AppFilePath + ".refinfo.xml";
        }

        private void LoadReferencesAttachedLocally()
        {
            if (IsRemote)
            {
                return;
            }
            if (!File.Exists(GetReferenceAttachedLocallyFileName()))
            {
                m_LocalReferenceCache = new RefInfoCache();
                Logger.WriteTrace("Cannot load references attached locally - so creating empty reference cache");
                return;
            }
            FileStream oFileStream = null;
            try
            {
                oFileStream = File.Open(GetReferenceAttachedLocallyFileName(), FileMode.Open);
                SoapFormatter formatter = new SoapFormatter();
                formatter.AssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple;
                m_LocalReferenceCache = formatter.Deserialize(oFileStream) as RefInfoCache;
                oFileStream.Close();
                Logger.WriteTrace("Local reference chache loaded");
            }
            catch (Exception e)
            {
                if (oFileStream != null)
                {
                    oFileStream.Close();
                }
                Logger.WriteError("Error while local reference cache initialization: " + e.Message);
            }
            if (m_LocalReferenceCache == null)
            {
                m_LocalReferenceCache = new RefInfoCache();
                Logger.WriteTrace("Cannot load references attached locally - so creating empty reference cache");
            }
        }

        private void SaveReferencesAttachedLocally()
        {
            if (IsRemote)
            {
                return;
            }
             FileStream oFileStream = null;
            try
            {
                string sFileName = GetReferenceAttachedLocallyFileName();
                Logger.WriteTrace("Saving references to : " + sFileName + " for Document: " + this.WorkDirFilePath + "(" + this.AppFilePath + "\\" + this.AppID + ")");
                oFileStream = File.Create(sFileName);
                SoapFormatter formatter = new SoapFormatter();
                formatter.AssemblyFormat = System.Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple;
                formatter.Serialize(oFileStream, m_LocalReferenceCache);
                oFileStream.Close();
            }
            catch (Exception e)
            {
                if (oFileStream != null)
                {
                    oFileStream.Close();
                }
                Logger.WriteError("Error while SaveReferencesAttachedLocally: " + e.Message);
            }
        }
        
        public bool AttachSelectedReference(DsDocument reference, UInt64 refelmId, bool bOverlay)
        {
            using (Logger oLog = new Logger())
            {
                bool bResult = false;

                StopReferencePolling();
                if (IsRemote)
                {
                    // attach reference in provider with information
                    if (m_pProvider.ReferenceAttachSelected(this.DocumentODMAID, reference.WorkDirFilePath,
                        refelmId, bOverlay ? ReferenceType.rltOverlay : ReferenceType.rltRefFile))
                    {
                        Logger.WriteTrace("Reference: " + reference.WorkDirFilePath + " is attached to " + WorkDirFilePath);
                        bResult = true;
                    }
                }
                else
                {

                    RefInfo refinfo = new RefInfo(refelmId);
                    refinfo.ReferencePath = reference.WorkDirFilePath;
                    refinfo.ReferenceODMAID = reference.DocumentODMAID;
                    refinfo.Type = bOverlay ? ReferenceType.rltOverlay : ReferenceType.rltRefFile;
                    Logger.WriteTrace("Reference: " + reference.WorkDirFilePath + " is attached locally to " +
                            this.WorkDirFilePath + "(" + this.AppFilePath + "\\" + this.AppID + ")");
                    m_LocalReferenceCache.AddReference(refinfo);
                    bResult = true;
                }
                StartReferencePolling();
                return bResult;
            }
        }

        public bool AttachReference(DsDocument reference, UInt64 refelmId, bool bOverlay)
        {
            using (Logger oLog = new Logger())
            {
                bool bResult = false;

                StopReferencePolling();
                if (IsRemote)
                {
                    // attach reference in provider with information
                    if (m_pProvider.ReferenceAttach(this.WorkDirFilePath, reference.DocumentODMAID,
                        refelmId, bOverlay ? ReferenceType.rltOverlay : ReferenceType.rltRefFile))
                    {
                        Logger.WriteTrace("Reference: " + reference.WorkDirFilePath + " is attached to " + WorkDirFilePath);
                        bResult = true;
                    }
                }
                else
                {

                    RefInfo refinfo = new RefInfo(refelmId);
                    refinfo.ReferencePath = reference.WorkDirFilePath;
                    refinfo.ReferenceODMAID = reference.DocumentODMAID;
                    refinfo.Type = bOverlay ? ReferenceType.rltOverlay : ReferenceType.rltRefFile;
                    Logger.WriteTrace("Reference: " + reference.WorkDirFilePath + " is attached locally to " +
                            this.WorkDirFilePath + "(" + this.AppFilePath + "\\" + this.AppID + ")");
                    m_LocalReferenceCache.AddReference(refinfo);
                    bResult = true;
                }
                StartReferencePolling();
                return bResult;
            }
        }

        bool IsReferenceInInitialReferenceSet(UInt64 RefElmId)
        {
            if (m_InitialReferenceSet == null)
            {
                return false;
            }
            foreach (RefInfo r in m_InitialReferenceSet)
            {
                if (r.RefElmId == RefElmId)
                {
                    return true;
                }
            }
            return false;
        }
        // get the refrences from ProjectWise
        public List<RefInfo> GetReferences()
        {
            using (Logger oLog = new Logger())
            {
                List<RefInfo> alReferences = new List<RefInfo>();
                IDictionary<UInt64, PWProvider.ReferenceInformation> dictionary = m_pProvider.GetDocumentReferences(DocumentODMAID);
                foreach (PWProvider.ReferenceInformation oRef in dictionary.Values)
                {
                    RefInfo r = new RefInfo(oRef.ElementID);
                    r.ReferenceODMAID = oRef.DocumentODMAID;
                    r.ReferencePath = m_pProvider.ODMAIDToLocalPath(r.ReferenceODMAID);
                    alReferences.Add(r);
                }

                return (alReferences);

            }
        }

        // copies reference info to local file
        // obtains distionary of references with ele
        public bool InitializeReferences(List<RefInfo> ReferencesSavedInDocument)
        {
            return InitializeReferences(ReferencesSavedInDocument, false);
        }

        // copies reference info to local file
        // obtains distionary of references with ele
        public bool InitializeReferences(List<RefInfo> ReferencesSavedInDocument, bool reload)
        {
            using (Logger oLog = new Logger())
            {
                Logger.WriteTrace("Initializing references for: " + AppFilePath);
                // single reference files are already opened
                // just store master model reference information item id
                // and run reference polling

                bool bResult = false;

                m_InitialReferenceSet = ReferencesSavedInDocument;

                if (!IsRemote)
                {

                    LoadReferencesAttachedLocally();
                    Logger.WriteTrace("Document is not remote");

                    return bResult;
                }               

                // the information about all references is given from UI-Class (Main)
                // in InitializeReferences calls
                bool bWariningProcessed = false;
                IDictionary<UInt64, PWProvider.ReferenceInformation> dictionary = m_pProvider.GetDocumentReferences(DocumentODMAID);
                Logger.WriteTrace("Processing references saved in PW");
                foreach (PWProvider.ReferenceInformation oRef in dictionary.Values)
                {
                    Logger.WriteTrace("Reference to process : RefElmId " + oRef.ElementID.ToString() + ", GUID: " + oRef.documentGuid.ToString() +
                        ", ODMAID: " + (string.IsNullOrEmpty(oRef.DocumentODMAID) ? "" : oRef.DocumentODMAID) +
                        ", Type: " + oRef.Type.ToString());

                    // this path is check out and no new info is added from PW dictionary
                    if ((ReferencesSavedInDocument.Count == 0) && (oRef.ElementID != 0))
                    {
                        bWariningProcessed = false;
                    }
                    else
                    {

                        // Process this path only is ReferenceSavedInDocument has non-null RecElmId data"
                        bWariningProcessed = false;
                        foreach (RefInfo r in ReferencesSavedInDocument)
                        {
                            if ((r.RefElmId != 0) && (oRef.ElementID != 0) && (oRef.ElementID == r.RefElmId))
                            {
                                bWariningProcessed = true;
                                break;
                            }
                        }
                    }
                    if (!bWariningProcessed)
                    {
                        // add reference if only in DMS to ReferencesSavedInDocument
                        RefInfo r = new RefInfo(oRef.ElementID);
                        r.referenceGuid = oRef.documentGuid;
                        r.ReferenceODMAID = oRef.DocumentODMAID;
                        ReferencesSavedInDocument.Add(r);
                        Logger.WriteTrace("Reference will be added");
                    }
                    else
                    {
                        Logger.WriteTrace("Reference is found, ignored");
                    }
                }

                // the part below synchronizes local info with PW
                Logger.WriteTrace("Processing references in document");
                foreach (RefInfo refinfo in ReferencesSavedInDocument)
                {
                    Logger.WriteTrace("Reference to process : RefElmId " + refinfo.RefElmId.ToString() + ", GUID: " + refinfo.referenceGuid.ToString() +
                        ", ODMAID: " + (string.IsNullOrEmpty(refinfo.ReferenceODMAID) ? "" : refinfo.ReferenceODMAID) +
                        ", Path: " + (string.IsNullOrEmpty(refinfo.ReferencePath) ? "" : refinfo.ReferencePath) +
                        ", Type: " + refinfo.Type.ToString());

                    if (refinfo.RefElmId == 0)
                    {
                        Logger.WriteError("Incorrect RefElmId");
                        throw new Exception("Incorrect RefElmId");
                    }

                    string refPath = "";

                    bool res = m_pProvider.ReferenceOpen(WorkDirFilePath, ref refPath, refinfo.RefElmId, false, reload, false);
                    
                    if (res)
                    {
                        Logger.WriteTrace("Reference: " + refPath + " is initialized for document: " + WorkDirFilePath);
                        if (refinfo.ReferencePath.ToLower() != refPath.ToLower())
                        {
                            if (!bResult)
                            {
                                bResult = true;
                            }
                            refinfo.ReferencePath = refPath;
                            Logger.WriteTrace("Changing reference path to " + refPath);
                        }
                    }
                    else
                    {
                        Logger.WriteWarning("Reference: " + refPath + " cannot be initialized for document: " + WorkDirFilePath);
                    }
                }

                Logger.WriteTrace("References initialized with result: " + bResult.ToString());
                return bResult;

            }
        }

        public void SynchronizeReferences(List<RefInfo> ReferencesSavedInDocument)
        {
            if (IsRemote)
            {
                Logger.WriteTrace("Processing remote document references");
                SynchronizeReferences(ReferencesSavedInDocument, this, true);
            }
            else
            {
                Logger.WriteError("invocation allowed for remote documents only");
            }
        }

        public void SynchronizeReferences(List<RefInfo> ReferencesSavedInDocument, DsDocument targetDoc, bool bDeleteReferencesMissingInThisDocument)
        {
            using (Logger oLog = new Logger())
            {
                // Get the set of existing references from server
                IDictionary<UInt64, PWProvider.ReferenceInformation> dictionaryExisting = m_pProvider.GetDocumentReferences(targetDoc.DocumentODMAID);
                // Decline if there are no references to sycnrhonize
                if ((dictionaryExisting == null) || ((ReferencesSavedInDocument.Count == 0) && (dictionaryExisting.Count == 0)))
                {
                    Logger.WriteTrace("There are no references to process");
                    return;
                }

                StopReferencePolling();
                // process saved in revit file
                // check the set of candidates for addition
                List<RefInfo> addSet = new List<RefInfo>();

                // synchronize revit set with document set
                // removeset: documentset / revitset
                // addset: revitset / documentset
                Logger.WriteTrace("Processing references in document");
                foreach (RefInfo refinfo in ReferencesSavedInDocument)
                {
                    Logger.WriteTrace("Reference to process : RefElmId " + refinfo.RefElmId.ToString() + ", GUID: " + refinfo.referenceGuid.ToString() +
                        ", ODMAID: " + (string.IsNullOrEmpty(refinfo.ReferenceODMAID) ? "" : refinfo.ReferenceODMAID) +
                        ", Path: " + (string.IsNullOrEmpty(refinfo.ReferencePath) ? "" : refinfo.ReferencePath) +
                        ", Type: " + refinfo.Type.ToString());
                    // check if reference is not yet added to Document Storage
                    if (!dictionaryExisting.ContainsKey(refinfo.RefElmId))
                    {
                        Logger.WriteTrace("Reference will be added");
                        addSet.Add(refinfo);
                    }
                    else
                    {
                        if (dictionaryExisting[refinfo.RefElmId].DocumentODMAID != refinfo.ReferenceODMAID)
                        {
                            addSet.Add(refinfo);
                            Logger.WriteTrace("Reference will be added");
                        }
                        else
                        {
                            Logger.WriteTrace("Reference is found, ignored");
                        }
                        
                        // to deal withrefs which link type was changed
                        m_pProvider.SetLinkType(targetDoc.WorkDirFilePath, refinfo.RefElmId, refinfo.Type);
                    }
                }
                // check the set of candidates for deletion
                List<RefInfo> deleteSet = new List<RefInfo>();

                // process saved in PW file
                Logger.WriteTrace("Processing references saved in PW");
                foreach (PWProvider.ReferenceInformation oRef in dictionaryExisting.Values)
                {
                    Logger.WriteTrace("Reference to process : RefElmId " + oRef.ElementID.ToString() + ", GUID: " + oRef.documentGuid.ToString() +
                         ", ODMAID: " + (string.IsNullOrEmpty(oRef.DocumentODMAID) ? "" : oRef.DocumentODMAID) +
                         ", Type: " + oRef.Type.ToString());

                    // search for their ODMA ID in revit document set
                    bool bRevitReferenceFound = false;
                    foreach (RefInfo refinfo in ReferencesSavedInDocument)
                    {
                        
                        if (refinfo.RefElmId == oRef.ElementID)
                        {
                            // break the search if there is local file instead of reference
                            if (ErrStatus.OpenFromDisk == DocStorage.Instance.IsPWFile(refinfo.ReferencePath))
                            {
                                break;
                            }
                            // if filenames are different mark to delete
                            string sPath = m_pProvider.ODMAIDToLocalPath(oRef.DocumentODMAID);
                            if (Path.GetFileName(sPath).ToLower() == Path.GetFileName(refinfo.ReferencePath).ToLower())
                            {
                                bRevitReferenceFound = true;
                                break;
                            }
                            
                        }
                    }
                    // add the reference into remove set
                    // if the file with the same odma id has not been found in revit document
                    // or the file is local one
                    // if the local document is the case then do not delete references without deleteReferencesMissingInThisDocument == true
                    if (!bRevitReferenceFound)
                    {
                        RefInfo r = new RefInfo(oRef.ElementID);
                        r.referenceGuid = oRef.documentGuid;
                        r.ReferenceODMAID = oRef.DocumentODMAID;
                        // local document processing
                        if (!IsRemote)
                        {
                            if (bDeleteReferencesMissingInThisDocument || m_LocalReferenceCache.ReferencesToDelete.Contains(r.RefElmId) || IsReferenceInInitialReferenceSet(r.RefElmId))
                            {
                                Logger.WriteTrace("Reference will be removed");
                                deleteSet.Add(r);
                            }
                            else
                            {
                                Logger.WriteTrace("Found local reference, ignored");
                            }
                        }
                        else
                        {
                            Logger.WriteTrace("Reference will be removeed because it does not exist");
                            deleteSet.Add(r);
                        }
                    }
                    else
                    {
                        Logger.WriteTrace("Reference found, ignored");
                    }
                }
   
                Logger.WriteTrace("Processing references to add");
                foreach (RefInfo refinfo in addSet)
                {
                    Logger.WriteTrace("Reference to process : RefElmId " + refinfo.RefElmId.ToString() + ", GUID: " + refinfo.referenceGuid.ToString() +
                        ", ODMAID: " + (string.IsNullOrEmpty(refinfo.ReferenceODMAID) ? "" : refinfo.ReferenceODMAID) +
                        ", Path: " + (string.IsNullOrEmpty(refinfo.ReferencePath) ? "" : refinfo.ReferencePath) +
                        ", Type: " + refinfo.Type.ToString());
                    
                    // search for addition item in local cache own_change_set
                    // if it is found, its ODMA ID and type are taken from the cache
                    if (!IsRemote && m_LocalReferenceCache.ReferencesToAdd.ContainsKey(refinfo.RefElmId) && !m_LocalReferenceCache.ReferencesToDelete.ContainsKey(refinfo.RefElmId))
                    {
                        // when on saveas current document changes are saved and synchronized before references are saved locally 
                        // so on sync the cache is empty then - and if it has an item for add - we need to fix with local item changes
                       if (String.IsNullOrEmpty(refinfo.ReferenceODMAID))
                       {
                           refinfo.ReferenceODMAID = (m_LocalReferenceCache.ReferencesToAdd[refinfo.RefElmId] as RefInfo).ReferenceODMAID;
                           Logger.WriteTrace("Reference ODMAID changed to " + refinfo.ReferenceODMAID);
                       }
                       refinfo.Type = (m_LocalReferenceCache.ReferencesToAdd[refinfo.RefElmId] as RefInfo).Type;
                       Logger.WriteTrace("Reference type changed to " + refinfo.Type.ToString());
                    }


                    // add reference
                    if (!String.IsNullOrEmpty(refinfo.ReferenceODMAID))
                    {
                        if (m_pProvider.ReferenceAttach(targetDoc.WorkDirFilePath, refinfo.ReferenceODMAID, refinfo.RefElmId, refinfo.Type))
                        {
                            Logger.WriteTrace("Reference: " + refinfo.ReferenceODMAID + " is attached to document: " + targetDoc.WorkDirFilePath + " type is: " + refinfo.Type.ToString());
                            // update local reference info if is was not stored yet
                            bool bFoundInList = false;
                            foreach (RefInfo r in m_InitialReferenceSet)
                            {
                                if (r.RefElmId == refinfo.RefElmId)
                                {
                                    bFoundInList = true;
                                    break;
                                }
                            }
                            if (!bFoundInList)
                            {
                                m_InitialReferenceSet.Add(refinfo);
                            }
                        }
                        else
                        {
                            Logger.WriteError("Cannot attach reference: " + refinfo.ReferenceODMAID + " to document: " + targetDoc.WorkDirFilePath + " type is: " + refinfo.Type.ToString());
                        }
                    }
                    else
                    {
                        Logger.WriteTrace("Reference ODMAID is undefined, ignored");
                    }
                }
                
                Logger.WriteTrace("Processing references to remove");
                foreach (RefInfo refinfo in deleteSet)
                {
                    Logger.WriteTrace("Reference to process : RefElmId " + refinfo.RefElmId.ToString() + ", GUID: " + refinfo.referenceGuid.ToString() +
                        ", ODMAID: " + (string.IsNullOrEmpty(refinfo.ReferenceODMAID) ? "" : refinfo.ReferenceODMAID) +
                        ", Path: " + (string.IsNullOrEmpty(refinfo.ReferencePath) ? "" : refinfo.ReferencePath) +
                        ", Type: " + refinfo.Type.ToString());
                    // search for addition item in local cache own_change_set
                    // if it is found remove is skipped
                    bool bRefAdded = false;
                    foreach (RefInfo r in addSet)
                    {
                        if (r.RefElmId == refinfo.RefElmId && !String.IsNullOrEmpty(r.ReferenceODMAID))   // !String.IsNullOrEmpty(r.ReferenceODMAID) - to add reference in status of REFERENCE_INFO_S_UNLOADED
                        {
                            bRefAdded = true;
                            Logger.WriteTrace("Reference " + refinfo.ReferenceODMAID + " has been added and won't be removed");
                            break;
                        }
                    }
                    if (!bRefAdded)
                    {
                        // remove reference
                        if (targetDoc.DetachReference(refinfo.RefElmId))
                        {
                            Logger.WriteTrace("Reference: " + refinfo.ReferenceODMAID + " is removed from document: " + targetDoc.WorkDirFilePath + " type is: " + refinfo.Type.ToString());
                            // update local reference info if is was not stored yet
                            for (int i = 0; i < m_InitialReferenceSet.Count; i++)
                            {
                                if (m_InitialReferenceSet[i].RefElmId == refinfo.RefElmId)
                                {
                                    m_InitialReferenceSet.RemoveAt(i);
                                }
                            }
                        }
                        else
                        {
                            Logger.WriteTrace("Cannot remove reference: " + refinfo.ReferenceODMAID + " from document: " + targetDoc.WorkDirFilePath + " type is: " + refinfo.Type.ToString());
                        }
                    }
                }

                

                // clear local reference cache
                m_LocalReferenceCache = new RefInfoCache();
                
                // return polling
                StartReferencePolling();
            }
        }

        // A separate method for saveas case: the central file referenices are saved, local ones are dropped from memory
        public void SynchronizeReferencesAfterSaveAs(List<RefInfo> ReferencesSavedInDocument, DsDocument targetDoc)
        {
            using (Logger oLog = new Logger())
            {
                // References are attached to  Central File (the current document on saveas is the central file)
                DsDocument referenceSetHolder = this as DsDocument;
                if (DocType.LocalCopy == DocType)
                {
                    referenceSetHolder = this.CentralFile;
                }

                // Get the set of existing references from server
                IDictionary<UInt64, PWProvider.ReferenceInformation> dictionaryExisting = m_pProvider.GetDocumentReferences(referenceSetHolder.DocumentODMAID);
                // Decline if there are no references to sycnrhonize
                if ((dictionaryExisting == null) || ((ReferencesSavedInDocument.Count == 0) && (dictionaryExisting.Count == 0)))
                {
                    Logger.WriteTrace("There are no references to process");
                    return;
                }


                // synchronize revit set with document set
                // removeset: documentset / revitset
                // addset: revitset / documentset
                Logger.WriteTrace("Processing references in document");

                // check the set of candidates for addition
                List<RefInfo> addSet = new List<RefInfo>();

                foreach (RefInfo refinfo in ReferencesSavedInDocument)
                {
                    Logger.WriteTrace("Reference to process : RefElmId " + refinfo.RefElmId.ToString() + ", GUID: " + refinfo.referenceGuid.ToString() +
                        ", ODMAID: " + (string.IsNullOrEmpty(refinfo.ReferenceODMAID) ? "" : refinfo.ReferenceODMAID) +
                        ", Path: " + (string.IsNullOrEmpty(refinfo.ReferencePath) ? "" : refinfo.ReferencePath) +
                        ", Type: " + refinfo.Type.ToString());
                    
                    // check if reference is not yet added to Document Storage - just assign ODMA ID if it is
                    if (dictionaryExisting.ContainsKey(refinfo.RefElmId))
                    {
                        refinfo.ReferenceODMAID = dictionaryExisting[refinfo.RefElmId].DocumentODMAID;
                        addSet.Add(refinfo);
                        Logger.WriteTrace("Reference will be added");
                    }
                    // alternatively search for addition item in local cache
                    // if addition item is found update it and add to the set
                    else if (m_LocalReferenceCache.ReferencesToAdd.ContainsKey(refinfo.RefElmId) && !m_LocalReferenceCache.ReferencesToDelete.ContainsKey(refinfo.RefElmId))
                    {
                        refinfo.ReferenceODMAID = (m_LocalReferenceCache.ReferencesToAdd[refinfo.RefElmId] as RefInfo).ReferenceODMAID;
                        addSet.Add(refinfo);
                        Logger.WriteTrace("Reference will be added");
                    }
                }
           
                Logger.WriteTrace("Processing references to add");
                foreach (RefInfo refinfo in addSet)
                {
                    Logger.WriteTrace("Reference to process : RefElmId " + refinfo.RefElmId.ToString() + ", GUID: " + refinfo.referenceGuid.ToString() +
                        ", ODMAID: " + (string.IsNullOrEmpty(refinfo.ReferenceODMAID) ? "" : refinfo.ReferenceODMAID) +
                        ", Path: " + (string.IsNullOrEmpty(refinfo.ReferencePath) ? "" : refinfo.ReferencePath) +
                        ", Type: " + refinfo.Type.ToString());
                    // add reference
                    if (!String.IsNullOrEmpty(refinfo.ReferenceODMAID))
                    {
                        if (m_pProvider.ReferenceAttach(targetDoc.WorkDirFilePath, refinfo.ReferenceODMAID, refinfo.RefElmId, refinfo.Type))
                        {
                            Logger.WriteTrace("Reference: " + refinfo.ReferenceODMAID + "is attached to document: " + targetDoc.WorkDirFilePath + " type is: " + refinfo.Type.ToString());
                        }
                        else
                        {
                            Logger.WriteError("Cannot attach reference: " + refinfo.ReferenceODMAID + " to document: " + targetDoc.WorkDirFilePath + " type is: " + refinfo.Type.ToString());
                        }
                    }
                }
            }
        }
        
        public void ValidateReferences(List<RefInfo> ReferencesSavedInDocument, ref List<RefInfo> unresolvedOnDMS)
        {
            using (Logger oLog = new Logger())
            {
                if (!IsRemote)
                {
                    Logger.WriteWarning("Validate references cannot be invoked for local document");
                    return;
                }

                // Get the set of existing references from server
                IDictionary<UInt64, PWProvider.ReferenceInformation> dictionaryExisting = m_pProvider.GetDocumentReferences(DocumentODMAID);
                // Decline if there are no references to sycnrhonize
                if ((dictionaryExisting == null) || ((ReferencesSavedInDocument.Count == 0) && (dictionaryExisting.Count == 0)))
                {
                    Logger.WriteTrace("There are no references to process");
                    return;
                }

                // process saved in revit file
                // check the set of candidates for addition
                List<RefInfo> addSet = new List<RefInfo>();

                // synchronize revit set with document set
                // removeSet: documentSet / revitSet
                // addSet: revitSet / documentSet
                foreach (RefInfo refinfo in ReferencesSavedInDocument)
                {
                    // check if reference is not yet added to Document Storage
                    if (!dictionaryExisting.ContainsKey(refinfo.RefElmId))
                    {
                        addSet.Add(refinfo);
                    }
                }
                Logger.WriteTrace("Checking unresolved references");
                foreach (RefInfo refinfo in addSet)
                {
                    Logger.WriteTrace("Reference to process : RefElmId " + refinfo.RefElmId.ToString() + ", GUID: " + refinfo.referenceGuid.ToString() +
                        ", ODMAID: " + (string.IsNullOrEmpty(refinfo.ReferenceODMAID) ? "" : refinfo.ReferenceODMAID) +
                        ", Path: " + (string.IsNullOrEmpty(refinfo.ReferencePath) ? "" : refinfo.ReferencePath) +
                        ", Type: " + refinfo.Type.ToString());
                    // check unresolved references
                    string odmaID = m_pProvider.LocalPathToODMAID(refinfo.ReferencePath);
                    if (odmaID == "")
                    {
                        Logger.WriteTrace("Reference: " + refinfo.ReferencePath + " cannot be resolved on PW");
                        unresolvedOnDMS.Add(refinfo);
                    }
                    else
                    {
                        Logger.WriteTrace("Reference: " + refinfo.ReferencePath + " resolved on PW");
                    }
                }
            }
        }

        public bool DetachReference(UInt64 RefElmId)
        {
            using (Logger oLog = new Logger())
            {
                bool bResult = false;
                StopReferencePolling();
                if (IsRemote)
                {
                    // detach reference in provider
                    if (m_pProvider.DetachReference(DocumentODMAID, "", RefElmId))
                    {
                        Logger.WriteTrace("Reference: " + RefElmId + "is detached from document: " + DocumentODMAID);
                        bResult = true;
                    }
                }
                else
                {
                    m_LocalReferenceCache.DeleteReference(new RefInfo(RefElmId));
                    Logger.WriteTrace("Reference: " + RefElmId + "is detached locally from document: " + this.WorkDirFilePath);
                    bResult = true;
                }
                StartReferencePolling();
                return bResult;
            }
        }

        // Reference Polling
        public bool StartReferencePolling()
        {
            if (!IsRemote)
            {
                Logger.WriteError("Reference polling cannot be started for local document " + this.AppFilePath);
                return false;
            }
            if (Configuration.ReferencePollingInterval > 0)
            {
                if (m_bRefPollingStopped)
                {
                    if (m_pProvider.StartReferencePolling(WorkDirFilePath, (int)Configuration.ReferencePollingInterval))
                    {
                        Logger.WriteTrace("Reference polling is started for " + WorkDirFilePath);
                        m_bRefPollingStopped = false;
                    }
                    else
                    {
                        Logger.WriteWarning("Cannot start reference polling for " + WorkDirFilePath); ;
                        return false;
                    }
                }
                else
                {
                    Logger.WriteWarning("Reference polling is already started for " + WorkDirFilePath);
                }
            }
            else
            {
                Logger.WriteTrace("Reference polling is not started for " + WorkDirFilePath + " because polling is turned off");
            }
            return true;
        }

        internal bool StopReferencePolling()
        {
            if (!IsRemote)
            {
                Logger.WriteError("Reference polling cannot be stopped for local document " + this.AppFilePath);
                return false;
            }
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
            {
                Logger.WriteTrace("Reference polling is already stopped for " + WorkDirFilePath);
            }

            return true;
        }

        // check existing reference changed in provider
//        If external reference if changed then return list( WorkdirFilenames)
        // Use WorkdirfileName as RevitReferenceID
        public List<string> AskReloadReferences(bool bSilent)
        {
            using (Logger oLog = new Logger())
            {
                List<string> retval = new List<string>();
                string[] workdirfilenames = null;
                if (m_pProvider.DoReloadReferences(WorkDirFilePath, ref workdirfilenames, bSilent))
                {
                    if (workdirfilenames != null)
                    {
                        foreach (string s in workdirfilenames)
                        {
                            string extension = Path.GetExtension(s);
                            if ((extension.ToLower() != ".bmp") && (extension.ToLower() != ".jpg")
                                && (extension.ToLower() != ".jpeg") && (extension.ToLower() != ".png")
                                && (extension.ToLower() != ".tif"))
                            {
                                retval.Add(s);
                            }
                        }
                    }
                }
                return retval;
            }
        }
        #endregion                   
        // Reference Control

        #region Perform checkout/check in operations

        public ErrStatus CheckOutReference(List<RefInfo> ReferencesSavedInDocument, string sReferenceFilePath)
        {
            using (Logger oLog = new Logger())
            {
                if (AppFilePath.ToLower() == sReferenceFilePath.ToLower())
                {
                    return ErrStatus.OK;
                }
                // find and check out reference
                bool bIsReference = false;
                string sODMAID = m_pProvider.LocalPathToODMAID(sReferenceFilePath);
                if (String.IsNullOrEmpty(sODMAID))
                {
                    return ErrStatus.OK;
                }
                DsDocument oDoc = (this.DocType == DocType.LocalCopy) ? this.CentralFile : this;
                // Get the set of existing references from server
                IDictionary<UInt64, PWProvider.ReferenceInformation> dictionaryExisting = m_pProvider.GetDocumentReferences(oDoc.DocumentODMAID);
                // Decline if there are no references to check out
                if ((dictionaryExisting == null) || ((ReferencesSavedInDocument.Count == 0) && (dictionaryExisting.Count == 0)))
                {
                    return ErrStatus.OK;
                }

                // Check if it is really a reference and not a just document (e.g. activated in family editor)
                foreach (PWProvider.ReferenceInformation refinfo in dictionaryExisting.Values)
                {
                    if (refinfo.DocumentODMAID == sODMAID)
                    {
                        bIsReference = true;
                        break;
                    }
                }

                if (!bIsReference)
                {
                    foreach (RefInfo refinfo in ReferencesSavedInDocument)
                    {
                        if (refinfo.ReferencePath.ToLower() == sReferenceFilePath.ToLower())
                        {
                            bIsReference = true;
                            break;
                        }
                    }

                }

                // think if the condition is not to be changed with (ErrStatus.OpenFromDisk != DocStorage.Instance.IsPWFile(refFilePath))
                if (bIsReference)
                {
                    ErrStatus ret = (ErrStatus)m_pProvider.LockDocument(sODMAID);
                    if (ret != ErrStatus.OK)
                    {
                        return ret;
                    }
                }
                return ErrStatus.OK;
            }
        }

        public ErrStatus CheckInReference(List<RefInfo> ReferencesSavedInDocument, string sReferenceFilePath)
        {
            using (Logger oLog = new Logger())
            {
                if (AppFilePath.ToLower() == sReferenceFilePath.ToLower())
                {
                    return ErrStatus.OK;
                }
                // find and check out reference
                bool bIsReference = false;
                string sODMAID = m_pProvider.LocalPathToODMAID(sReferenceFilePath);
                if (String.IsNullOrEmpty(sODMAID))
                {
                    return ErrStatus.OK;
                }
                DsDocument oDoc = (this.DocType == DocType.LocalCopy) ? this.CentralFile : this;
                // Get the set of existing references from server
                IDictionary<UInt64, PWProvider.ReferenceInformation> dictionaryExisting = m_pProvider.GetDocumentReferences(oDoc.DocumentODMAID);
                // Decline if there are no references to check out
                if ((dictionaryExisting == null) || ((ReferencesSavedInDocument.Count == 0) && (dictionaryExisting.Count == 0)))
                {
                    return ErrStatus.OK;
                }

                // Check if it is really a reference and not a just document (e.g. activated in family editor)
                foreach (PWProvider.ReferenceInformation refinfo in dictionaryExisting.Values)
                {
                    if (refinfo.DocumentODMAID == sODMAID)
                    {
                        bIsReference = true;
                        break;
                    }
                }

                if (!bIsReference)
                {
                    foreach (RefInfo refinfo in ReferencesSavedInDocument)
                    {
                        if (refinfo.ReferencePath.ToLower() == sReferenceFilePath.ToLower())
                        {
                            bIsReference = true;
                            break;
                        }
                    }

                }

                
                // think if the condition is not to be changed with (ErrStatus.OpenFromDisk != DocStorage.Instance.IsPWFile(refFilePath))
                if (bIsReference)
                {
                    ErrStatus ret = (ErrStatus)m_pProvider.UnlockDocument(sODMAID, true);
                    if (ret != ErrStatus.OK)
                    {
                        return ret;
                    }
                }
                return ErrStatus.OK;
            }
        }
        #endregion
        // Perform checkout/check in operations

        #region Other methods

        public void ShowProperties()
        {
            using (Logger oLog = new Logger())
            {
                if (!IsRemote)
                {
                    Logger.WriteError("show properties  cannot be invoked for local document");
                    return;
                }

                m_pProvider.ShowProperties(this.WorkDirFilePath);
            }
        }

        public void UpdatePollingIntervals()

        {
            // update central file polling interval
            if (this.DocType == DocType.CentralFile)
            {
                StopPolling();
                m_Polling.TimeToWait = Configuration.CentralFilePollingInterval;
                StartPolling(true);
            }

            // update reference polling interval
            if (this.DocType == DocType.CentralFile || this.DocType == DocType.Project || this.DocType == DocType.ProjTemplate)
            {
                StopReferencePolling();
                StartReferencePolling();
            }

        }

        public void UpdateReferences(List<RefInfo> ReferencesSavedInDocument)
        {
            using (Logger oLog = new Logger())
            {
                Logger.WriteTrace("Updating reference information for: " + AppFilePath);
                // only the information about GUIDS (unique ids in DsSorage) 
                // is updated (not the ODMA IDs of references themselves)
                if (this.DocType != DocType.CentralFile)
                {
                    return;
                }

                List<RefInfo> referencesSavedInDoc = new List<RefInfo>();


                IDictionary<UInt64, PWProvider.ReferenceInformation> dictionary = m_pProvider.GetDocumentReferences(DocumentODMAID);

                bool bFoundInArray;
                foreach (PWProvider.ReferenceInformation oRef in dictionary.Values)
                {
                    // This part is used when no reference updating is required (first of sync operation)
                    if ((ReferencesSavedInDocument.Count == 0) && (oRef.ElementID != 0))
                    {
                        bFoundInArray = false;
                    }
                    else
                    {
                        bFoundInArray = false;
                        // if the oref element ID is non zero (otherwise there is file from Contextual menu item)
                        foreach (RefInfo r in ReferencesSavedInDocument)
                        {
                            if ((r.RefElmId != 0) && (oRef.ElementID != 0) && (oRef.ElementID == r.RefElmId))
                            {
                                bFoundInArray = true;
                                break;
                            }
                        }
                    }

                    if (!bFoundInArray)
                    {
                        // add reference if only in DMS to ReferencesSavedInDocument
                        RefInfo r = new RefInfo(oRef.ElementID);
                        r.referenceGuid = oRef.documentGuid;
                        r.ReferenceODMAID = oRef.DocumentODMAID;
                        referencesSavedInDoc.Add(r);
                    }
                }


                // update reference guids here
                foreach (RefInfo refinfo in referencesSavedInDoc)
                {
                    if (refinfo.RefElmId == 0)
                    {
                        // Incorrect RefElmId                        
                        throw new Exception("Incorrect RefElmId");
                    }
                    string refPath = "";
                    if (m_pProvider.ReferenceOpen(WorkDirFilePath, ref refPath, refinfo.RefElmId, false, false, false))
                    {
                        Logger.WriteTrace("Reference: " + refPath + " is initialized for document: " + WorkDirFilePath);
                    }
                }
            }
        }

        public RefInfo GetSavedRefInfo(UInt64 RefElmId)
        {
            RefInfo refinfo = null;
            IDictionary<UInt64, PWProvider.ReferenceInformation> dictionaryExisting = m_pProvider.GetDocumentReferences(DocumentODMAID);
            if (dictionaryExisting != null && dictionaryExisting.ContainsKey(RefElmId))
            {
                refinfo = new RefInfo(RefElmId);
                refinfo.RefElmId = RefElmId;
                refinfo.ReferenceODMAID = dictionaryExisting[RefElmId].DocumentODMAID;
                refinfo.ReferencePath = m_pProvider.ODMAIDToLocalPath(refinfo.ReferenceODMAID);
            }
            return refinfo;
        }


        public bool CheckPermissionFilesCreationPossibility(string sMasterPath)
        {
            bool bWriting = WritingPermissionDocuments;
            WritingPermissionDocuments = true;

            string sPermissionLocation = Path.GetDirectoryName(sMasterPath) + "\\";
            string sPrefix = Path.GetFileNameWithoutExtension(sMasterPath) + "_";

            // try to create the first permission file and delete it afterwards
            string newfile = sPermissionLocation + sPrefix + PermissionFiles.Files[0];
            string result = m_pProvider.CreateDocument(newfile, 0);
            if (String.IsNullOrEmpty(result))
            {
                WritingPermissionDocuments = bWriting;
                return false;
            }

            m_pProvider.DeleteDocument(DocStorage.Instance.GetWorkDirPath(newfile, DocType.Project));
            WritingPermissionDocuments = bWriting;

            return true;
        }
        // create type document on PW, save information into the close procedures    
        public ErrStatus AddRevitTypeDocument(string sOriginalFamilyPath, DsDocument oFamilyTypeDoc)
           {
               using (Logger oLog = new Logger())
               {
                   DsDocument doc = null;

                   if (DocType.Family != this.DocType)
                   {
                       return ErrStatus.OK;
                   }
                   // for new family files no type is created - it will be created via ShadowCopy feature    
                   if (String.IsNullOrEmpty(sOriginalFamilyPath))
                   {
                       return ErrStatus.OK;
                   }

                   // check if original file has .txt file near with it
                   string sOriginalTypeFilePath = Path.Combine(Path.GetDirectoryName(sOriginalFamilyPath), Path.GetFileNameWithoutExtension(sOriginalFamilyPath) + ".txt");

                   // no type file in original place -> no type file created
                   if (!File.Exists(sOriginalTypeFilePath))
                   {
                       return ErrStatus.OK;
                   }

                   string sTypeFilePath = Path.Combine(Path.GetDirectoryName(WorkDirFilePath), Path.GetFileNameWithoutExtension(WorkDirFilePath) + ".txt");
                   if (oFamilyTypeDoc != null)
                   {
                       doc = oFamilyTypeDoc;
                   }
                   else
                   {
                       
                       doc = DocStorage.Instance.CreateDocument(sTypeFilePath, DocType.RevitType);

                       if (doc == null)
                       {
                           Logger.WriteError("Failed to create revit type document on ProjectWise");
                           return ErrStatus.Fail;
                       }
                       try
                       {
                           File.Copy(sOriginalTypeFilePath, sTypeFilePath, true);
                       }
                       catch (Exception)
                       {
                           Logger.WriteError("Failed to update revit type file to working directory");
                           DocStorage.Instance.DeleteDocumentFromServer(doc);
                           return ErrStatus.Fail;
                       }
                   }

                   if (!m_pProvider.AddSatelliteDocument(this.DocumentODMAID, doc.DocumentODMAID))
                   {
                       Logger.WriteError("Failed to add revit type document as satellite document");
                       DocStorage.Instance.DeleteDocumentFromServer(doc);
                       return ErrStatus.Fail;
                   }
                   
                   ErrStatus result = (ErrStatus)m_pProvider.UnlockDocument(doc.DocumentODMAID, true);

                   if (result != ErrStatus.OK)
                   {
                       Logger.WriteError("Failed to unlock revit type file on ProjectWise");
                       DocStorage.Instance.DeleteDocumentFromServer(doc);
                   }
                   else
                   {
                       doc.IsReadOnly = true;
                       // close document otherwise it is locked
                       doc.Close();
                   }
                   return result;
               }
           }

           public bool CanBeOpenInRevit
           {
               get
               {
                   if ((DocType.Project == DocType) || 
                       (DocType.Family == DocType) || 
                       (DocType.ProjTemplate == DocType) || 
                       (DocType.BuildingComp == DocType))
                   {
                       return true;
                   }
                   return false;
               }
           }

           // Unique reference (and hence links) count
           public long ServerLinksCount
           {
               get
               {
                   long lLinksCount = 0;

                   if ((DocType.CentralFile == DocType)
                        || (DocType.Project == DocType)
                        || (DocType.ProjTemplate == DocType)
                        || (DocType.LocalCopy == DocType)
                        )
                   {
                       string sParentODMAID = this.DocumentODMAID;
                       if (DocType.LocalCopy == DocType)
                       {
                           sParentODMAID = this.CentralFile.DocumentODMAID;
                       }

                       IDictionary<UInt64, PWProvider.ReferenceInformation> oRefs = m_pProvider.GetDocumentReferences(sParentODMAID);
                       if (oRefs != null)
                       {
                           lLinksCount += oRefs.Count;
                       }
                   }



                   return lLinksCount;
           }
           }

        public ErrStatus FreeAndClose()
        {
            using (Logger oLog = new Logger())
            {
                ErrStatus eResult = ErrStatus.OK;

                StopPolling();
                StopReferencePolling();
                m_LocalReferenceCache = null;
                m_Polling = null;
                m_bRefPollingStopped = true;

                if (IsRemote)
                {
                    if (!IsReadOnly)
                    {
                        eResult = (ErrStatus)m_pProvider.UnlockDocument(m_sDocumentODMAId, false);
                        IsReadOnly = true;
                    }

                    if (eResult == ErrStatus.OK)
                    {
                        if (m_pProvider.CloseDocument(WorkDirFilePath))
                        {
                            eResult = ErrStatus.OK;
                        }
                        else
                        {
                            eResult = ErrStatus.Fail;
                        }
                    }
                }

                Dispose();

                return eResult;
            }
        }

        public long LastPermissionFileAccessTime
        {
            get
            {
                bool bLocked = false;
                long lResult;
                try
                {
                    Monitor.Enter(this, ref bLocked);
                    lResult = this.m_lLastPermissionFileAccessTime;
                }
                finally
                {
                    if (bLocked)
                    {
                        Monitor.Exit(this);
                    }
                }
                return lResult;
            }
            set
            {
                bool bLocked = false;

                try
                {
                    Monitor.Enter(this, ref bLocked);
                    this.m_lLastPermissionFileAccessTime = value;
                }
                finally
                {
                    if (bLocked)
                    {
                        Monitor.Exit(this);
                    }
                }
            }
        }

        public long LastPermissionFileCheckoutErrorTime
        {
            get { return m_lLastPermissionFileCheckoutErrorTime; }
            set { m_lLastPermissionFileCheckoutErrorTime = value; }
        }

        // this method is executed in a separate thread
        private void CheckinPermissions()
        {
            using (Logger oLog = new Logger())
            {
                    
                    this.m_bPermissionFilesWerentCheckedIn = false;
                    int nIdleTime = 0;

                    TimeSpan timeoutInterval = TimeSpan.FromSeconds(1.0);
                    int timeoutWait = (int)timeoutInterval.TotalMilliseconds / 10;
                    do
                    {
                        Thread.Sleep(timeoutWait);
                        // idle time check starts with inactivity - other process lock permission files
                        if (nIdleTime == 0)
                        {
                            Logger.WriteTrace("Permission file check in thread is waiting for inactivity for " + AppFilePath);
                            // the time is noted only when other process lock permission files
                            if (this.ArePermissionDocumentsLocked())
                            {
                                this.LastPermissionFileAccessTime = DateTime.Now.Ticks;
                            }
                        }
                        // note out the time of permission files being modified by plug-in
                        nIdleTime++;
                        if (10 == nIdleTime)
                        {
                            nIdleTime = 0;
                        }
                        if (this.WritingPermissionDocuments)
                        {
                            this.LastPermissionFileAccessTime = DateTime.Now.Ticks;
                        }
                        // document has been unloaded 
                        if (m_bTerminatePermissionFileCheckInThread)
                        {
                            this.PermissionsCheckinThreadStarted = false;
                            m_bTerminatePermissionFileCheckInThread = false;
                            this.m_bPermissionFilesWerentCheckedIn = true;
                            // signal that we've finished
                            m_PermissionCheckinWaitHandle.Set();
                            return;
                        }
                    }
                    while (DateTime.Now.Ticks - this.LastPermissionFileAccessTime < (long)(Configuration.BorrowingInactivityInterval * TimeSpan.TicksPerSecond));
                    // check in is to be performed only if permission files are locked
                    bool bPermissionFileCheckedIn = false;
                    foreach (DsDocument oDoc in this.PermissionDocs)
                    {
                        if (oDoc.IsReadOnly)
                        {
                            bPermissionFileCheckedIn = true;
                            break;
                        }
                    }
                    if (!bPermissionFileCheckedIn)
                    {
                        Logger.WriteTrace("Permission files check in started from special thread for " + this.AppFilePath + " (ID=" + this.DocID.ToString() + ")");
                        ErrStatus result = CheckinPermissionDocuments(true, true);
                        if (result != ErrStatus.OK)
                        {
                            Logger.WriteError("Error: can't check in permission files from special thread for " + this.AppFilePath + " (ID=" + this.DocID.ToString() + ")");
                        }
                    }
                    else
                    {
                        Logger.WriteWarning("Permission files check in can't be started from special thread for " + this.AppFilePath + " (ID=" + this.DocID.ToString() + ") because they are already checked in");
                    }
                    this.PermissionsCheckinThreadStarted = false;
                    m_bTerminatePermissionFileCheckInThread = false;
                    // signal that we've finished
                    m_PermissionCheckinWaitHandle.Set();
            }

        }
        public void StartPermissionFileCheckInThread()
        {
            if (DocType.CentralFile != this.DocType)
            {
                return;
            }
            bool bLocked = false;
            try
            {
                Monitor.Enter(m_oSynchLock, ref bLocked);
                if (m_bPermissionsCheckinThreadStarted)
                {
                    return;
                }
                m_bPermissionsCheckinThreadStarted = true;
            }
            finally
            {
                if (bLocked)
                {
                    Monitor.Exit(m_oSynchLock);
                }
            }
            m_bTerminatePermissionFileCheckInThread = false;
            m_oPermissionFileCheckInThread = new Thread(this.CheckinPermissions);
            m_oPermissionFileCheckInThread.Start();
            Logger.WriteTrace("Starting permission files check in thread for " + AppFilePath);
        }
        public void StopPermissionFileCheckInThread()
        {
            if (DocType.CentralFile != this.DocType)
            {
                return;
            }
            if (!PermissionsCheckinThreadStarted)
            {
                return;
            }
            Logger.WriteTrace("Stopping permission files check in thread for " + AppFilePath);
            m_bTerminatePermissionFileCheckInThread = true;
            m_PermissionCheckinWaitHandle.WaitOne();
            Logger.WriteTrace("Permission files check in thread stopped for " + AppFilePath);
        }
       
        public bool IsPermissionFilesWerentCheckedIn
        {
            get { return m_bPermissionFilesWerentCheckedIn; }
            set { m_bPermissionFilesWerentCheckedIn = value; }
        }
        // check permission files upon central file closed
        // check if permission files integrity after central file checkout
        // this is required because user can make a backup of central file after checking out (using save as)
        // and we need to recreate permission documents for this new document
        // then permission files which have been freed (by other users)
        public bool CheckPermissionFilesIntegrity()
        {
            return CheckPermissionFilesIntegrity(true);
        }
        public bool CheckPermissionFilesIntegrity(bool skipEmptySetValidation)
        {
            if (DocType.CentralFile != this.DocType)
            {
                return true;
            }

            // initialize flag
            bool WritingPermissionDocumentsOld = WritingPermissionDocuments;

            if (PermissionDocs.Count == 0)
            {
                //////////////////////////////////////////////
                // for fix of break on document upgrade
                // (when trying to restore integrity for files with not yet created files)
                // this is a temporary quick fix

                if (skipEmptySetValidation)
                    return true;
            }

            if (PermissionDocs.Count == PermissionFiles.Files.Length)
            {
                return (true);
            }
            
            WritingPermissionDocuments = true;
            bool bFileExist = false;
            // check if every necessary permission file exists, create documents for missing ones
            // for all permission files from the list
            foreach (string sPermFile in PermissionFiles.Files)
            {
                bFileExist = false;
                // check if NEW permission document does not exist in vector of permission documents
                // and create it in DS and PW
                foreach (DsDocument doc in PermissionDocs)
                {
                    if (Path.GetFileName(doc.WorkDirFilePath).ToLower() == Path.GetFileNameWithoutExtension(WorkDirFilePath).ToLower() + "_" + sPermFile)
                    {
                        bFileExist = true;
                        break;
                    }
                }
                    
                if (!bFileExist)
                {
                    // check continuity for upgrade case
                    string sPermissionLocation = "";
                    string sPrefix = "";
                    try
                    {
                        sPermissionLocation = Path.GetDirectoryName(WorkDirFilePath) + "\\";
                        sPrefix = Path.GetFileNameWithoutExtension(WorkDirFilePath) + "_";
                    }
                    catch (Exception)
                    {
                        // failed to parse path
                        Logger.WriteError("Failed to obtain permission files location");
                        WritingPermissionDocuments = WritingPermissionDocumentsOld;
                        return (false);
                    }

                    // reload permission document
                    DsDocument oNewPermissionDoc = DocStorage.Instance.CreateDocument(Path.Combine(sPermissionLocation, sPrefix + sPermFile), DocType.Permission);
                    // abandon on error
                    if (oNewPermissionDoc == null)
                    {
                        Logger.WriteError("Failed to create permission file on ProjectWise");
                        WritingPermissionDocuments = WritingPermissionDocumentsOld;
                        return false;
                    }

                    // add satellite permission doc
                    if (!m_pProvider.AddSatelliteDocument(this.DocumentODMAID, oNewPermissionDoc.DocumentODMAID))
                    {
                        Logger.WriteError("Failed to add permission file as satellite document");
                        WritingPermissionDocuments = WritingPermissionDocumentsOld;
                        return false;
                    }

                    if (!oNewPermissionDoc.UpdateServerCopy(false, ARecType.None))
                    {
                        Logger.WriteError("Failed to update server copy of permission file");
                        WritingPermissionDocuments = WritingPermissionDocumentsOld;
                        return false;
                    }

                    // check in permission file which are to be checked in
                    if (this.IsReadOnly)
                    {
                        oNewPermissionDoc.CheckIn(true, true, true, false);
                    }

                    // add permission doc to list of related permission docs
                    PermissionDocs.Add(oNewPermissionDoc);
                }
            }
            WritingPermissionDocuments = WritingPermissionDocumentsOld;
            return (true);
        }

        public List<RefInfo> ServerDocumentRefInfo
        {
            get
            {
                List<RefInfo> alRes = new List<RefInfo>(0);
                IDictionary<UInt64, PWProvider.ReferenceInformation> dictionary = m_pProvider.GetDocumentReferences(DocumentODMAID);
                foreach (PWProvider.ReferenceInformation oRef in dictionary.Values)
                {
                    RefInfo r = new RefInfo(oRef.ElementID);
                    r.ReferenceODMAID = oRef.DocumentODMAID;
                    r.referenceGuid = oRef.documentGuid;
                    r.ReferencePath = m_pProvider.ODMAIDToLocalPath(oRef.DocumentODMAID);
                    alRes.Add(r);
                }

                return alRes;
            }
        }

        // frees document (and satellites for central files)
        // and updates local copy
        public void FreeAndReloadFromServer()
        {
            using (Logger oLog = new Logger())
            {
                DsDocument oDoc = this as DsDocument;
                if (DocType.LocalCopy == DocType && CentralFile != null)
                {
                    oDoc = CentralFile;
                }
                bool bFlag = oDoc.WritingPermissionDocuments;
                oDoc.WritingPermissionDocuments = true;
                if (!oDoc.IsReadOnly)
                {
                    m_pProvider.UnlockDocument(oDoc.m_sDocumentODMAId, false);
                    oDoc.IsReadOnly = true;
                }
                if (IntPtr.Zero == oDoc.AppID)
                {
                    // purge all local copies
                    oDoc.PurgeLocalCopy();
                    if (DocType.CentralFile == oDoc.DocType)
                    {
                        foreach (DsDocument oPerm in oDoc.PermissionDocs)
                        {
                            oPerm.IsReadOnly = true;
                            oPerm.PurgeLocalCopy();
                        }
                    }
                    // update local copies
                    oDoc.UpdateLocalCopy();
                    if (DocType.CentralFile == oDoc.DocType)
                    {
                        oDoc.UpdateAllPermissionsDocumentsLocally(false);
                    }
                }
                oDoc.WritingPermissionDocuments = bFlag;
            }
        }
        #endregion
        // other methods
        #region Private section
        private string m_sAppFilePath = ""; // path to PW Local REVIT file on App disk (e.g. worksharing directory)
        private string m_sWorkDirFilePath = ""; // path to PWWorkDir duplicate for dms editing
        private string m_sDocumentODMAId = "";  // ODMA id of the document in server
        private string m_sServerMoniker = ""; // ODMA id of PW server

        private IntPtr m_pAppID = new IntPtr(0);   // ApplicationID is handle of opened Revit project, 0 - no doc open
        private long m_lDocID;	// long id of the document in DS document list
        private bool m_bIsReadOnly;   // document status - can write or read only
        private bool m_bIsWritable;   // document can be written if user has corresponding rights on file server
        private bool m_bIsWritableChecked = false; // document writable status can be checked
        private bool m_bIsRemote = true;	// if the document is on PW server
        private bool m_bIsNew;		// if file have not been saved on DMS/PW
        private bool m_bWritingPermissionDocuments;
        private bool m_bDisposed;
        private bool m_bDisposingStarted;

        private object m_oSynchLock = new object();
        private Boolean m_bIsResolveLinksDialogShownOnOpen; // flag stating that resolve links dialog is been shown on open

        // PW content info
        private PWProvider m_pProvider;
        // object designed to perform delayed check in whenever it's safe
        private DelayedCheckinPerformer m_oDelayedCheckinPerformer;
        // check in no earler that file is released by Revit
        private bool m_bDelayCheckIn = false; // used for central file saving as local copy
        private DocType m_eDocType = DocType.Project;
        private PWPollingSet m_Polling = new PWPollingSet();
        private bool m_bRefPollingStopped = true;
        private DsDocument m_CentralFile = null;

        // additional permission files handling information
        private bool m_bPermissionsCheckinThreadStarted = false;
        // service thread object
        private Thread m_oPermissionFileCheckInThread = null;
        // marked at active phases, no need for check in thread to wait for inactivity
        private long m_lLastPermissionFileAccessTime = 0;
        // needs to wait for inactivity after the latest checkout error (if it was)
        private long m_lLastPermissionFileCheckoutErrorTime = 0;
        // terminates service thread when CF document is being closed
        private volatile bool m_bTerminatePermissionFileCheckInThread = false;
        // this flag is set when CF document is closed, but permission files are not checked in
        // this means that the thread failed to check in permission files due to lock failure
        // in this case PermissionsCheckInThread tries to check in permission files when CF is being opened
        // so that next started thread will automatically checkin permission files
        private bool m_bPermissionFilesWerentCheckedIn = false;
        // Central File checkin delay flag. Is set upon receiving watcher's SaveToCentral event
        private bool m_centralFileCheckinScheduled = false;


        private ArrayList m_PermissionDocs = new System.Collections.ArrayList();
        // contains the list of reference infos loaded with the file
        private List<RefInfo> m_InitialReferenceSet = null;
        private RefInfoCache m_LocalReferenceCache = new RefInfoCache();

        #endregion

        private DsDocument()
        {

        }
        
        // destructor
        ~DsDocument()
        {
            if (m_oDelayedCheckinPerformer != null)
            {
                m_oDelayedCheckinPerformer.Stop();
            }
        }

        internal DsDocument(PWProvider pProvider, DocType eDocType)
        {
            m_pProvider = pProvider;
            m_eDocType = eDocType;
            m_Polling.TimeToWait = Configuration.CentralFilePollingInterval;
            m_Polling.documentChanged += new PWPollingSet.DocumentChangedEventHandler(Polling_documentChanged);
            m_oDelayedCheckinPerformer = new DelayedCheckinPerformer(this, Configuration.DelayedCheckinInterval, Configuration.DelayedCheckinTimeout);
            m_oDelayedCheckinPerformer.FileUnlockTimeoutEvent += new System.EventHandler(this.FileUnlockTimeoutHandler);
        }
    }
}
