/*
 * Wraps a COM interop integrator, reached through Integrator.I, so a host application can open,
 * create, check in, lock, save and link documents identified by ODMA IDs or local paths. Most
 * public methods forward to one Integrator.I call inside try/catch and turn a failure into false,
 * an empty string, null or FileDialogResult.Fail, so callers must check return values rather than
 * expect exceptions. The constructor stores the application name and window handle and calls
 * Initialize, which registers a DDE open listener whose callbacks are relayed as OpenFromPWEEvent;
 * Uninitialize detaches it again. Reference polling keeps one ReferncesChangeListener per
 * lower-cased master path in m_Listeners and relays its changes through ReferenceChanged. Calls
 * that return FileDialogResult.NotConnected raise ServerConnectionLost.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

using System.Diagnostics;
using pwintegrator.Interop;
using System.Windows.Forms;
using System.IO;

namespace PWIntegratorNet
{
    /// <summary>
    /// Instances hold the initialization flag, the cached DMSOFF flags, the DDE listener with its
    /// handler, and the polling listener table. Only CheckIn and the polling listener's Changed
    /// callback take locks; every other member runs unsynchronized.
    /// </summary>
    public class PWProvider
    {
        #region Constructors

        /// <summary>
        /// Creates the DDE listener and its handler before Initialize so that Initialize can
        /// register and subscribe them. Exceptions raised while building them are only traced.
        /// Initialize reports its own failures through its return value, which is ignored here.
        /// </summary>
        public PWProvider(string sApplication, IntPtr hWnd)
        {

            try
            {

                m_bProviderInitialized = false;

                // This object is handed to InitializeEx as the DDE event sink, and its callbacks
                // end up in OnDDEOpenDocument.
                m_DDEOpenListener = new PWDocumentOpenListener();

                // The handler is kept in a field so that Initialize and Uninitialize attach and
                // detach the same delegate.
                m_DDEOpenListenerDelegate = new PWDocumentOpenListener.DDEOpenEventHandler(OnDDEOpenDocument);

                m_sIntegratedApplication = sApplication;

                m_lAppHWND = hWnd;

                // If this returns false, m_bProviderInitialized stays false and a later Initialize
                // call can retry the whole sequence.
                Initialize();

            }
            catch (Exception ex)
            {
                System.Diagnostics.Trace.WriteLine("PWAPIWrapper creation failed:" + ex.Message);
            }
            // This sits outside the try block, so the trace line is written even when creation
            // failed; WriteMessage swallows its own errors.
            WriteMessage(LOGGER_SEVERITY.LOG_TRACE,"PWAPIWrapper creation complete");
        }

        #endregion

        #region Events

        /// <summary>
        /// This event is thrown when external appllication request from ProjectWise explorer to open a PW document
        /// Should be subscribe to to gracefully close the document bfore this event termination
        /// </summary>
        public event DDEOpenEventHandler OpenFromPWEEvent;

        /// <summary>
        /// This event is thrown when we use a disconnected or captive datasource and the server connection is interupted.
        /// The application that interfaces with PW should gracefully shutdown the application through this event.
        /// </summary>
        public event ConnectionLostEventHandler ServerConnectionLost;

        public event ReferenceChangedEventHandler ReferenceChanged;

        #endregion

        #region Public Functions

        /// <summary>
        /// Does nothing and returns true when already initialized, so repeated calls do not
        /// register the sink twice. The DDE handler is subscribed only after InitializeEx returns,
        /// so a throwing InitializeEx leaves no handler attached and returns false.
        /// </summary>
        public bool Initialize()
        {
            try
            {
                if (!m_bProviderInitialized)
                {
                    // The window handle is passed as a 64-bit integer via ToInt64, and the
                    // listener is cast to the sink interface it implements.
                    Integrator.I.InitializeEx(m_sIntegratedApplication, (pwintegrator.Interop.IwpsWOdm_DDEServerEvents)m_DDEOpenListener, m_lAppHWND.ToInt64());
                    m_DDEOpenListener.DDEOpenEvent += m_DDEOpenListenerDelegate;

                    // Failure to read the DMSOFF flags does not fail initialization. Both flags
                    // simply fall back to false.
                    try
                    {
                        m_bDMSOFF = Integrator.I.DMSOFF;
                        m_bGeneralDMSOFF = Integrator.I.GeneralDMSOFF;
                    }
                    catch (Exception)
                    {
                        m_bDMSOFF = false;
                        m_bGeneralDMSOFF = false;
                    }

                    m_bProviderInitialized = true;
                    WriteMessage(LOGGER_SEVERITY.LOG_TRACE, "PWAPIWrapper initialization complete");

                }

            }
            catch (Exception ex)
            {
                // Clearing the flag means the next Initialize call runs InitializeEx again instead
                // of returning early.
                m_bProviderInitialized = false;
                m_bDMSOFF = false;

                System.Diagnostics.Trace.WriteLine("PWAPIWrapper initialization failed:" + ex.Message);

                return false;
            }
            return true;
        }

        /// <summary>
        /// Acts only when initialized. If Integrator.I.Uninitialize throws, the handler stays
        /// subscribed, the flag stays true, and false is returned, so a second call retries.
        /// </summary>
        public bool Uninitialize()
        {
            try
            {
                if (m_bProviderInitialized)
                {
                    Integrator.I.Uninitialize();
                    m_DDEOpenListener.DDEOpenEvent -= m_DDEOpenListenerDelegate;
                    m_bProviderInitialized = false;

                }
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }


        /// <summary>
        /// Relays a DDE open request with this provider as sender and a new OpenEventArgs carrying
        /// the same ODMA ID and ReadOnly value. OpenFromPWEEvent is invoked directly, so it must
        /// have a subscriber before a DDE request arrives.
        /// </summary>
        public virtual void OnDDEOpenDocument(object sender, OpenEventArgs e)
        {
            OpenFromPWEEvent(this, new OpenEventArgs(e.OdmaID, e.ReadOnly));
        }

        /// <summary>
        /// The window handle is passed as Int64. Any exception from the login call yields false.
        /// </summary>
        public bool Login(IntPtr hwnd)
        {
            try
            {
                Integrator.I.Login(hwnd.ToInt64());
            }

            catch (Exception ex)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns the folder ODMA ID that CreateDocumentEx reports and discards the document ID.
        /// If the call throws, sFolderODMAID keeps whatever it holds, which starts empty.
        /// </summary>
        public string CreateDocument(string sLocalFilePath, int lApplicationID)
        {
            string sODMAID = "";
            string sFolderODMAID = "";

            try
            {
                Integrator.I.CreateDocumentEx(sLocalFilePath, out sODMAID, out sFolderODMAID, lApplicationID);
            }
            catch (Exception)
            {
            }
            return sFolderODMAID;
        }

        /// <summary>
        /// Results traced through the code: a returned path sets sLocalPath and gives true; a null
        /// path with openLocal true gives false (marked as cancel); a null path with openLocal
        /// false sets bOpenLocal and gives true; an exception sets bFailed and gives false.
        /// bOpenLocal is only ever set to true here, so callers must initialize it.
        /// </summary>
        public bool OpenDocumentDialog(ref string sLocalPath, ref bool bReadOnly, ref bool bOpenLocal, string sDlgTitle, string sFilter, ref bool bFailed)
        {
            string localPath = sLocalPath;
            bool openLocal = false;
            bFailed = false;
            try
            {
                Integrator.I.OpenDocumentDlgEx(out localPath, ref bReadOnly, out openLocal, sDlgTitle, sFilter);
            }
            catch (Exception ex)
            {
                bFailed = true;
                WriteMessage(LOGGER_SEVERITY.LOG_TRACE, "OpenDocumentDialog failed:" + ex.Message);
                return false;
            }
            if (localPath != null)
            {
                sLocalPath = localPath;
                return true;
            }
            //cancell
            if (openLocal)
                return false;
            //open local
            bOpenLocal = true;
            return true;

        }

        /// <summary>
        /// Chooses one of three close paths. Silent with the common dialog closes and checks in by
        /// ODMA ID. Silent without it calls SilentCheckin with an empty second argument. Non-silent
        /// calls CloseDocument with 1 when bCheckinNow is true and 0 otherwise. Any failure returns
        /// false.
        /// </summary>
        public bool CheckIn(string sLocalPath, bool bCheckinNow, bool bSilent, bool bWithComDlg)
        {
            // Pending window messages are processed before taking the lock, so queued UI work runs
            // ahead of the check-in.
            System.Windows.Forms.Application.DoEvents();
            // Locking on the provider serializes concurrent CheckIn calls made on the same
            // instance.
            lock (this)
            {

                if (bSilent)
                {
                    try
                    {
                        // The ODMA ID is resolved through LocalPathToODMAID, which falls back to a
                        // second lookup when the first one returns nothing.
                        if (bWithComDlg)
                            Integrator.I.CloseDocumentAndCheckIn(LocalPathToODMAID(sLocalPath));
                        else
                            Integrator.I.SilentCheckin(sLocalPath, "");
                    }
                    catch (Exception)
                    {
                        return false;
                    }

                }
                else
                {
                    if (bCheckinNow)
                    {
                        try
                        {
                            Integrator.I.CloseDocument(sLocalPath, 1);
                        }
                        catch (Exception)
                        {
                            return false;
                        }
                    }
                    else
                    {
                        try
                        {
                            Integrator.I.CloseDocument(sLocalPath, 0);
                        }
                        catch (Exception)
                        {
                            return false;
                        }

                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Both ref flags are reset first, so a caller's earlier values never leak through. A null
        /// path is normalized to an empty string.
        /// </summary>
        public string OpenDocumentReadWrite(string sDocumentODMAID, ref bool bIsReadOnly, bool bSilent, ref bool bCancelled, bool forceWriteOpen)
        {
            string sPath = "";
            bIsReadOnly = false;
            bCancelled = false;
            try
            {
                // forceWriteOpen and bSilent are passed straight through, and bIsReadOnly comes
                // back set by the call.
                Integrator.I.OpenDocumentEx2(sDocumentODMAID, out sPath, ref bIsReadOnly, bSilent, forceWriteOpen);

                if (sPath == null)
                    sPath = "";
            }
            catch (System.Runtime.InteropServices.COMException comEx)
            {
                // COMException.ErrorCode carries the HRESULT. Only the user-cancelled code sets
                // bCancelled, which lets callers tell a cancel apart from a failure, since both
                // return an empty or unchanged path.
                if ((int)PW_API_ERROR.PW_API_USER_CANCELLED == comEx.ErrorCode)
                {
                    bCancelled = true;
                }
            }
            catch (Exception)
            {
            }
            return sPath;
        }

        /// <summary>
        /// Always passes 1 as the second argument, the same call CheckIn makes for a non-silent
        /// check-in with bCheckinNow, but without the DoEvents or the lock.
        /// </summary>
        public bool CloseDocument(string sLocalPath)
        {
            try
            {
                Integrator.I.CloseDocument(sLocalPath, 1);

            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Opens the document with bIsReadOnly starting as true. A path that is null or missing on
        /// disk becomes an empty string, and any exception also leaves the path empty.
        /// </summary>
        public string OpenDocumentReadonly(string sDocumentODMAID, bool bIsSatellite)
        {
            string sPath = "";
            bool bIsReadOnly = true;
            try
            {

                string sLocalPath = Integrator.I.GetDocumentPathByODMAId(sDocumentODMAID);
                // When the document already has a local copy and is not a satellite, that copy is
                // closed first, so the read-only open does not meet the existing working copy.
                if (!string.IsNullOrEmpty(sLocalPath) && !bIsSatellite)
                    Integrator.I.CloseDocument(sLocalPath, 1);

                Integrator.I.OpenDocument(sDocumentODMAID, out sPath, ref bIsReadOnly);
                if ((sPath == null) || (!System.IO.File.Exists(sPath) ))
                    sPath = "";
            }
            catch (Exception)
            {
            }
            return sPath;
        }

        public bool FinishClosing()
        {
            try
            {
                Integrator.I.FinishClosing();
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// A failed query returns false, which looks the same as a document that does not exist.
        /// </summary>
        public bool IsDocumentExists(string sFilePath)
        {
            try
            {
                return Integrator.I.IsDocumentExists(sFilePath);
            }
            catch (Exception)
            {
            }
            return false;
        }


        /// <summary>
        /// The integer result is cast to FileDialogResult, and any exception leaves Fail. The event
        /// fires inside the try block, so a throwing handler is swallowed and the NotConnected
        /// result is still returned.
        /// </summary>
        public FileDialogResult LockDocument(string sDocumentODMAID)
        {
            FileDialogResult result = FileDialogResult.Fail;
            try
            {
                result = (FileDialogResult)Integrator.I.LockDocument(sDocumentODMAID);
                // ServerConnectionLost is raised with null EventArgs, and only when it has
                // subscribers.
                if ((result == FileDialogResult.NotConnected) &&
                    (ServerConnectionLost != null))
                    ServerConnectionLost(this, null);
            }
            catch (Exception)
            {
            }
            return result;
        }

        /// <summary>
        /// Same result mapping and NotConnected handling as LockDocument. bAcceptChanges is passed
        /// through unchanged.
        /// </summary>
        public FileDialogResult UnlockDocument(string sDocumentODMAID, bool bAcceptChanges)
        {
            FileDialogResult result = FileDialogResult.Fail;
            try
            {
                result = (FileDialogResult)Integrator.I.UnlockDocument(sDocumentODMAID, bAcceptChanges);
                if ((result == FileDialogResult.NotConnected) &&
                    (ServerConnectionLost != null))
                    ServerConnectionLost(this, null);
            }
            catch (Exception)
            {
            }
            return result;
        }


        /// <summary>
        /// Returns false on failure, the same value as a writable document.
        /// </summary>
        public bool IsDocumentReadOnly(string sDocumentODMAID)
        {
            try
            {
                return Integrator.I.IsDocumentReadOnly(sDocumentODMAID);
            }
            catch (Exception)
            {
            }
            return false;
        }

        public bool IsOutToMe(string sDocumentODMAID)
        {
            try
            {
                return Integrator.I.IsDocumentOutToMe(sDocumentODMAID);
            }
            catch (Exception)
            {
            }
            return false;
        }

        /// <summary>
        /// Tries GetDocumentODMAId first. If that throws or gives null or an empty string, it falls
        /// back to GetOdmaID, so the result is empty only when both lookups fail.
        /// </summary>
        public string LocalPathToODMAID(string sLocalPath)
        {
            string sDocumentODMAID = "";



            try
            {
                sDocumentODMAID = Integrator.I.GetDocumentODMAId(sLocalPath);

            }
            catch (Exception)
            {

            }
            if ((String.IsNullOrEmpty(sDocumentODMAID)) || (sDocumentODMAID == (null)))
                return GetOdmaID(sLocalPath);

            return sDocumentODMAID;
        }

        /// <summary>
        /// An exception and a null path both give an empty string.
        /// </summary>
        public string ODMAIDToLocalPath(string sDocumentODMAID)
        {
            string sPath = "";
            try
            {
                sPath = Integrator.I.GetDocumentPathByODMAId(sDocumentODMAID);

            }
            catch (Exception)
            {
                return "";
            }
            if (sPath != null) return sPath;
            return "";


        }

        /// <summary>
        /// A null from the call is returned as is; only an exception gives an empty string.
        /// </summary>
        public string GetDocumentMoniker(string sDocumentODMAID)
        {
            try
            {
                return Integrator.I.GetDocumentMoniker(sDocumentODMAID);
            }
            catch (Exception)
            {
            }
            return "";
        }

        /// <summary>
        /// Resolves the local path from the ODMA ID and saves that path. A failure in either step
        /// returns false, and a null or empty path is passed on unchanged.
        /// </summary>
        public bool SaveDocument(string sDocumentODMAID)
        {
            try
            {
                string sLocalPath = Integrator.I.GetDocumentPathByODMAId(sDocumentODMAID);
                Integrator.I.SaveDocument(sLocalPath);
            }
            catch (Exception)
            {
                return false;

            }
            return true;
        }

        public bool UpdateServerCopy(string sLocalPath, bool bShowCommentDlg)
        {
            try
            {
                Integrator.I.UpdateServerCopy(sLocalPath, bShowCommentDlg);
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        public bool PurgeDocumentCopy(string sDocumentODMAID)
        {
            try
            {
                Integrator.I.PurgeDocumentCopy(sDocumentODMAID);
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// The return value reports only whether the query succeeded; the answer itself is in
        /// bModified, which stays false on failure.
        /// </summary>
        public bool IsDocumentModifiedLocally(string sDocumentODMAID, out bool bModified)
        {
            bModified = false;
            try
            {
                Integrator.I.IsDocumentModifiedLocally(sDocumentODMAID, out bModified);
            }
            catch (Exception)
            {
                return false;
            }
            return true;


        }

        /// <summary>
        /// Passes the file name without its extension, filter index 0, and sExt and sDescr by ref.
        /// The flag is the literal 1. sRelPath starts as the current path.
        /// </summary>
        public string SaveAsDialog(string sCurrentFilePath, string sExtenstion, string sDescription)
        {

            string sExt = sExtenstion;
            string sDescr = sDescription;
            string sRelPath = sCurrentFilePath;
            string sFinalPath = sCurrentFilePath;
            bool bOKed = false;
            uint lfilt = 0;
            try
            {

                Integrator.I.SaveDocumentAsDlg(Path.GetFileNameWithoutExtension(sCurrentFilePath), ref lfilt, ref sExt, ref sDescr, (uint)1, ref sRelPath, out bOKed);
                // The chosen path is used only when it is non-empty and the dialog was confirmed;
                // a cancel or failure returns sCurrentFilePath unchanged.
                if ((!string.IsNullOrEmpty(sRelPath)) & bOKed)
                    sFinalPath = sRelPath;

            }
            catch (Exception)
            {

            }
            return sFinalPath;
        }

        /// <summary>
        /// Builds an array aligned by index with sArrExt by joining each extension and description
        /// with "/". sArrDescr must be at least as long as sArrExt, or GetValue throws. A null
        /// entry can also throw. Both callers catch these exceptions and return false.
        /// </summary>
        private void ComplecteExtWithDescription(string[] sArrExt, string[] sArrDescr, ref string[] sArrExtDescr)
        {
            for (int i = 0; i < sArrExt.Length; i++)
            {
                string sdesc = sArrDescr.GetValue(i) as string;
                string sext = sArrExt.GetValue(i) as string;
                // Growing the array one slot per pass leaves it exactly sArrExt.Length long. When
                // sArrExt is empty, the caller's one-element array is left as it is.
                Array.Resize(ref sArrExtDescr, i + 1);
                // Example: ".txt" with "Text files (*.txt)" removes "(*.txt)" and stores
                // ".txt/Text files ". An empty description, or an extension already containing
                // "/", stores the extension alone.
                if ((sdesc != "") && (!sext.Contains("/")))
                {
                    string sPart = "(*" + sext + ")";
                    if (sdesc.Contains(sPart))
                        sdesc = sdesc.Replace(sPart, "");

                    sArrExtDescr.SetValue(sext + "/" + sdesc, i);

                }
                else
                {
                    sArrExtDescr.SetValue(sext, i);

                }
            }
        }

        /// <summary>
        /// The filter index starts at 0 and the value the call returns is discarded. sFinalPath
        /// starts as the current path and is passed by ref.
        /// </summary>
        public bool SaveAsDialog(string sCurrentFilePath, string[] sArrExt, string[] sArrDescr, ref string sNewPath, ref bool bProcessInApp)
        {
            string sFinalPath = sCurrentFilePath;
            bool bOKed = false;
            try
            {
                uint lfilt = 0;
                string[] sArrExtDescr = { "" };
                ComplecteExtWithDescription(sArrExt, sArrDescr, ref sArrExtDescr);
                Integrator.I.SaveDocumentAsDlg2(sCurrentFilePath, ref lfilt, ref sArrExtDescr, ref sArrDescr, ref sFinalPath, out bOKed);

            }
            catch (Exception )
            {
                return false;
            }
            // Confirmed with a path sets sNewPath and returns true. Confirmed with an empty path
            // returns false. Not confirmed sets bProcessInApp and returns true (marked "open
            // local"). An exception returns false.
            if ((!string.IsNullOrEmpty(sFinalPath)) && (bOKed))
            {
                sNewPath = sFinalPath;
                return true;
            }
            else if (bOKed)
                return false;
            //open local
            bProcessInApp = true;
            return true;

        }

        // returns "filter index" in selected item 
        public bool SaveAsDialog(string sCurrentFilePath, string[] sArrExt, string[] sArrDescr, ref string sNewPath, ref bool bProcessInApp, ref uint lFilterIndex)
        {
            // Same flow and result mapping as the previous overload, except that lFilterIndex goes
            // in by ref as the dialog's starting filter instead of a local 0.
            string sFinalPath = sCurrentFilePath;
            bool bOKed = false;
            try
            {
                string[] sArrExtDescr = { "" };
                ComplecteExtWithDescription(sArrExt, sArrDescr, ref sArrExtDescr);
                Integrator.I.SaveDocumentAsDlg2(sCurrentFilePath, ref lFilterIndex, ref sArrExtDescr, ref sArrDescr, ref sFinalPath, out bOKed);

            }
            catch (Exception)
            {
                return false;
            }
            if ((!string.IsNullOrEmpty(sFinalPath)) && (bOKed))
            {
                sNewPath = sFinalPath;
                return true;
            }
            else if (bOKed)
                return false;
            //open local
            bProcessInApp = true;
            return true;

        }
        public bool DeleteDocument(string sLocalFilePath)
        {
            try
            {
                Integrator.I.DeleteDocument(sLocalFilePath);
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        public bool CloseDocumentAndFree(string sLocalFilePath)
        {
            try
            {
                Integrator.I.CloseDocumentAndFree(sLocalFilePath);
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Clears both out values, turns the document cache off around the selection dialog, and
        /// raises ServerConnectionLost when the result is NotConnected.
        /// </summary>
        public FileDialogResult ReferenceSelectToAttach(string sDialogTitle, string sFilter, string sDocumentToHighlightOdmaId, out string path, out string odmaid)
        {
            odmaid = "";
            path = "";
            FileDialogResult dlgresult = FileDialogResult.Fail;
            try
            {
                EnableDocumentCache(false);
                dlgresult = (FileDialogResult)Integrator.I.ReferenceSelectToAttachEx(sDialogTitle, sFilter,
                     sDocumentToHighlightOdmaId, out path, out odmaid);
                if ((dlgresult == FileDialogResult.NotConnected) &&
                    (ServerConnectionLost != null))
                    ServerConnectionLost(this, null);
            }
            catch (Exception)
            {
            }
            // This runs after the catch, so the cache is switched back on whether or not the
            // dialog call threw.
            EnableDocumentCache(true);
            return dlgresult;


        }

        /// <summary>
        /// The ReferenceType value is passed to the interop call as its underlying int.
        /// </summary>
        public bool ReferenceAttach(string masterDocumentPath, string sRefODMAID, UInt64 lRefElmID, ReferenceType referenceType)
        {

            try
            {
                Integrator.I.ReferenceAttach(masterDocumentPath, sRefODMAID, lRefElmID, (int)referenceType);
            }

            catch (Exception)
            {
                return false;
            }
            return true;
        }
        /// <summary>
        /// Same as ReferenceAttach, but takes the master as an ODMA ID and the reference as a path.
        /// </summary>
        public bool ReferenceAttachSelected(string sMasterODMAID, string sRefPath, UInt64 lRefElmID,
            ReferenceType referenceType)
        {

            try
            {

                Integrator.I.ReferenceAttachSelected(sMasterODMAID, sRefPath, lRefElmID, (int)referenceType);
            }

            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// The reference is identified by master ID, reference ID and element ID together.
        /// </summary>
        public bool DetachReference(string sMasterODMAID, string sRefODMAID, ulong lRefElmID)
        {

            try
            {
                Integrator.I.DetachReference(sMasterODMAID, sRefODMAID, lRefElmID);
            }

            catch (Exception)
            {
                return false;
            }
            return true;
        }


        /// <summary>
        /// Removes duplicate reference paths with an exact, case-sensitive comparison and keeps the
        /// order in which paths first appear. For example, {"a","b","a"} becomes {"a","b"}.
        /// </summary>
        public bool DoReloadReferences(string sMasterDocumentPath, ref string[] sReloadedReferences, bool bSilent)
        {
            string[] sFinalRefs = null;
            ArrayList arrList = new ArrayList();
            try
            {
                Integrator.I.DoReloadReferences(sMasterDocumentPath, ref sFinalRefs, bSilent);
                if (sFinalRefs != null)
                {

                    foreach (string sPath in sFinalRefs)
                    {
                        if (!arrList.Contains(sPath))
                        {
                            arrList.Add(sPath);
                        }

                    }

                    // sReloadedReferences is replaced only when at least one path came back;
                    // otherwise the caller's array is left as it was, and true is still returned.
                    if (arrList.Count > 0)
                        sReloadedReferences = (string[])arrList.ToArray(typeof(string));

                }
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// sDocumentPath is passed by ref, so the call may overwrite the caller's path with the
        /// updated local copy location.
        /// </summary>
        public bool UpdateLocalCopy(string sODMAID, ref string sDocumentPath, bool bUpdateReferences)
        {

            try
            {
                Integrator.I.UpdateLocalCopyEx(sODMAID, ref sDocumentPath, bUpdateReferences);
            }

            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns a dictionary keyed by element ID. It is empty when the call reports no
        /// references, and null when anything throws.
        /// </summary>
        public IDictionary<UInt64,ReferenceInformation> GetDocumentReferences(string sMasterODMAID)
        {
            try
            {
                object[] sArrRefs = null;
                Integrator.I.GetDocumentReferences(sMasterODMAID, ref sArrRefs);
                IDictionary<UInt64, ReferenceInformation> sReferences = new Dictionary<UInt64, ReferenceInformation>();
                if (sArrRefs != null)
                {
                    // foreach casts every element to IReferenceInfo; an element of another type
                    // throws and the method returns null.
                    foreach (IReferenceInfo refInfo in sArrRefs)
                    {
                        ReferenceInformation RefInf = new ReferenceInformation();
                        RefInf.ElementID = refInfo.ElementID;
                        RefInf.documentGuid = refInfo.DocumentGuid;
                        RefInf.Type = (ulong)refInfo.Type;
                        // Dictionary.Add throws on a repeated element ID, which also makes the
                        // whole result null. DocumentODMAID is not filled in here and is resolved
                        // later from documentGuid.
                        sReferences.Add(refInfo.ElementID, RefInf);
                    }
                }

                return sReferences;
            }
            catch (Exception)
            {
            }
            return null;
        }

        /// <summary>
        /// Paths are lower-cased as keys, so paths that differ only in case share one listener. An
        /// existing listener is reused and polling is restarted with the new interval.
        /// </summary>
        public bool StartReferencePolling(string sMasterDocumentPath, int minutesBetweenPolling)
        {

            try
            {
                ReferncesChangeListener refListner = null;
                if (m_Listeners.Contains(sMasterDocumentPath.ToLower()))
                {

                    refListner = m_Listeners[sMasterDocumentPath.ToLower()] as ReferncesChangeListener;
                    Integrator.I.StartReferencePolling(sMasterDocumentPath, refListner, minutesBetweenPolling);
                }
                else
                {
                    refListner = new ReferncesChangeListener(sMasterDocumentPath);
                    refListner.ReferenceChanged += new ReferncesChangeListener.ReferenceChangedEventHandler(RefListener_ReferenceChanged);
                    Integrator.I.StartReferencePolling(sMasterDocumentPath, refListner, minutesBetweenPolling);
                    // The new listener is stored only after StartReferencePolling succeeds, so a
                    // throwing start leaves nothing in the table.
                    m_Listeners.Add(sMasterDocumentPath.ToLower(), refListner);
                }



            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Re-raises with this provider as sender. The new args carry the same master path and the
        /// same list instance from the listener.
        /// </summary>
        void RefListener_ReferenceChanged(object sender, ReferenceChangedEventArgs e)
        {
            if (ReferenceChanged != null)
                ReferenceChanged(this, new ReferenceChangedEventArgs(e.MasterPath, e.UpdatedRefsList));
        }


        /// <summary>
        /// Stops polling first. If that throws, the listener stays in the table and false is
        /// returned.
        /// </summary>
        public bool StopReferencePolling(string sMasterDocumentPath)
        {

            try
            {

                Integrator.I.StopReferencePolling(sMasterDocumentPath);

                if (m_Listeners.Contains(sMasterDocumentPath.ToLower()))
                {
                    m_Listeners.Remove(sMasterDocumentPath.ToLower());
                }
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        public bool ReferenceOpen(string sMasterPath, ref string refPath, UInt64 Refelmid, bool openNonSelectedReferences, bool AllowReloadReferences, bool DoNotFetchReferences)
        {

            try
            {
                // Each boolean is converted to 1 or 0 for the interop call.
                Integrator.I.ReferenceOpen(sMasterPath, ref refPath, Refelmid, openNonSelectedReferences ? (1) : (0),
                     AllowReloadReferences ? (1) : (0), DoNotFetchReferences ? (1) : (0));

            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }


        /// <summary>
        /// The bare catch also traps exceptions that do not derive from Exception, and turns them
        /// into false.
        /// </summary>
        public bool AddSatelliteDocument(string sMasterODMAID, string sSatelliteODMAID)
        {

            try
            {

                Integrator.I.AddSatellitesToDocument(sMasterODMAID, sSatelliteODMAID);
            }
            catch
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Same NotConnected handling as LockDocument, applied to the satellites of a master
        /// document.
        /// </summary>
        public FileDialogResult LockSatellites(string sMasterODMAID)
        {
            FileDialogResult result = FileDialogResult.Fail;
            try
            {
                result = (FileDialogResult)Integrator.I.LockSatellites(sMasterODMAID);
                if ((result == FileDialogResult.NotConnected) &&
                    (ServerConnectionLost != null))
                    ServerConnectionLost(this, null);

            }
            catch (Exception)
            {
            }
            return result;
        }

        public FileDialogResult UnlockSatellites(string sMasterODMAID, bool AcceptChanges)
        {
            FileDialogResult result = FileDialogResult.Fail;
            try
            {
                result = (FileDialogResult)Integrator.I.UnlockSatellites(sMasterODMAID, AcceptChanges);
                if ((result == FileDialogResult.NotConnected) &&
                    (ServerConnectionLost != null))
                    ServerConnectionLost(this, null);

            }
            catch (Exception)
            {
            }
            return result;
        }

        /// <summary>
        /// Second lookup used by LocalPathToODMAID; any exception gives an empty string.
        /// </summary>
        private string GetOdmaID(string sLocalFilePath)
        {
            try
            {
                return Integrator.I.GetODMAIDbyLocalPath(sLocalFilePath);


            }
            catch (Exception)
            {
            }
            return "";


        }

        /// <summary>
        /// Normalizes the working directory to a full path without a trailing backslash, or returns
        /// an empty string when there is none or the call fails.
        /// </summary>
        public string GetWorkingDirectory()
        {
            string sDirPath = "";
            try
            {
                sDirPath = Integrator.I.GetWorkingDirectory();
                if (string.IsNullOrEmpty(sDirPath))
                    sDirPath = "";
                else
                {
                    // Appending a backslash before GetFullPath resolves the path as a directory.
                    // Example: "D:\\work" becomes "D:\\work\\" and then "D:\\work" once the
                    // trailing separator is stripped.
                    sDirPath += "\\";
                    sDirPath = Path.GetFullPath(sDirPath);

                    if (sDirPath.EndsWith("\\"))
                        sDirPath = sDirPath.Remove(sDirPath.Length - 1);
                }
            }
            catch (Exception)
            {
            }

            return sDirPath;

        }

        /// <summary>
        /// An exception gives an empty string; a null from the call is returned as is.
        /// </summary>
        public string GetDocumentOwner(string sDocumentODMAID)
        {
            try
            {
                return Integrator.I.GetDocumentOwner(sDocumentODMAID);
            }
            catch (Exception)
            {
            }
            return "";

        }

        public bool AddAuditRecord(string sDocumentODMAID, string sRecord)
        {
            try
            {

                Integrator.I.AddAuditRecord(sDocumentODMAID, sRecord);
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns an empty string on any failure.
        /// </summary>
        public string GetUserName()
        {
            try
            {
                return Integrator.I.GetCurrentUserName();
            }
            catch (Exception ex)
            {
            }
            return "";
        }

        /// <summary>
        /// The severity enum is passed as its int value. Logging failures are swallowed, so callers
        /// such as the constructor can log unconditionally.
        /// </summary>
        public void WriteMessage(LOGGER_SEVERITY severity, string sMessage)
        {
            try
            {
                Integrator.I.WriteOdmaLogMessage((int)severity, sMessage);
            }
            catch (Exception)
            {
            }
        }

        public void DisableProgressBar()
        {
            try
            {
                Integrator.I.DisableProgressBar();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// The cancelled flag is discarded, so true only means the properties dialog call did not
        /// throw.
        /// </summary>
        public bool ShowProperties(string sDocumentPath)
        {
            try
            {
                bool bCancelled = false;
                Integrator.I.PropertiesDlg(sDocumentPath, out bCancelled);
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Any failure returns the initial empty string.
        /// </summary>
        public string GetDataSourceStringAttribute(Guid oCompGUID, int lSettingID)
        {
            string sValue = "";
            try
            {
                sValue = Integrator.I.GetDataSourceStringAttribute(oCompGUID, lSettingID);

            }
            catch (Exception)
            {
            }
            return sValue;
        }

        #endregion

        #region Properties

        /// <summary>
        /// Unlike most members this has no try/catch, so interop exceptions reach the caller.
        /// </summary>
        public string CurrentWinCultureCode
        {
            get { return Integrator.I.CurrentWinCultureCode; }
        }

        /// <summary>
        /// Trims trailing backslashes and returns the parent directory. Example:
        /// "C:\\Apps\\Tool\\bin\\" becomes "C:\\Apps\\Tool\\bin", whose parent is "C:\\Apps\\Tool".
        /// A null or empty value is returned unchanged, and exceptions are not caught.
        /// </summary>
        public string PWInstallPath
        {
            get
            {
                string localpwpath = Integrator.I.ProjectWiseInstallPath;
                if (!string.IsNullOrEmpty(localpwpath))
                {
                    char[] pathCharsToTrim = { '\\' };
                    localpwpath = localpwpath.TrimEnd(pathCharsToTrim);
                    localpwpath = Directory.GetParent(localpwpath).FullName;

                }
                return localpwpath;

            }
        }

        public bool Logout(string sMessage)
        {
            try
            {
                Integrator.I.LogoutEx(sMessage);
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// No try/catch here either, so a failing call throws to the caller.
        /// </summary>
        public bool IsUseCaptive
        {
            get
            {
                return Integrator.I.IsUseCaptive();

            }
        }

        /// <summary>
        /// The integer dialog result is cast to FileDialogResult, and a null folder ID becomes an
        /// empty string. Unlike the lock methods, NotConnected does not raise ServerConnectionLost
        /// here.
        /// </summary>
        public FileDialogResult SelectFolder(ref string sFolderODMAID, string sExtraBtnText)
        {
            FileDialogResult filedialogres = FileDialogResult.Fail;
            try
            {
                filedialogres = (FileDialogResult)Integrator.I.SelectFolderEx(sExtraBtnText, out sFolderODMAID);
                if (string.IsNullOrEmpty(sFolderODMAID)) sFolderODMAID = "";
            }
            catch (Exception )
            {
            }
            return filedialogres;
        }

        /// <summary>
        /// The raw path is assigned before GetFullPath, so if normalization throws, the
        /// unnormalized path is returned.
        /// </summary>
        public string GetFolderPath(string sFolderODMAID)
        {
            string localfilepath = "";
            try
            {
                localfilepath = Integrator.I.GetFolderPath(sFolderODMAID);
                if (!string.IsNullOrEmpty(localfilepath))
                    localfilepath = Path.GetFullPath(localfilepath);

            }
            catch (Exception)
            {
            }
            return localfilepath;
        }

        public string GetFolderMoniker(string sFolderODMAID)
        {
            try
            {
                return Integrator.I.GetFolderMoniker(sFolderODMAID);
            }
            catch (Exception)
            {
            }
            return "";

        }


        public bool ImportLocalFolderToPW(string sPWFolderPath, string sLocalFolderPath)
        {
            try
            {
                Integrator.I.ImportLocalFolderToPW(sPWFolderPath, sLocalFolderPath);

            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Returns 0 when the call fails.
        /// </summary>
        public Int64 GetMaxFileName()
        {
            Int64 llength = 0;
            try
            {
                llength = Integrator.I.GetMaxFileName();
            }
            catch (Exception)
            {
            }
            return llength;
        }

        /// <summary>
        /// Calls OpenReferenceAsNewDocument; bReadOnly is exchanged by ref with the call.
        /// </summary>
        public bool OpenLinkAsNewDocument(string sMasterPath, string sLinkPath, UInt64 LinkID, ref bool bReadOnly)
        {
            try
            {
                Integrator.I.OpenReferenceAsNewDocument(sMasterPath, sLinkPath, LinkID, ref bReadOnly);
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// The ReferenceType value is passed as its int value.
        /// </summary>
        public bool SetLinkType(string sMasterPath, UInt64 uiLinkID, ReferenceType LinkType)
        {
            try
            {
                Integrator.I.SetReferenceType(sMasterPath, uiLinkID, (int)LinkType);
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        public bool UpdateReferenceCache(string sMasterODMAID)
        {
            try
            {
                Integrator.I.UpdateReferenceCache(sMasterODMAID);
            }
            catch (Exception)
            {
                return false;
            }
            return true;

        }

        /// <summary>
        /// Opens the reference and replaces every ".." in its path with the working directory.
        /// Example: "..\\refs\\a.txt" with "D:\\work" gives "D:\\work\\refs\\a.txt". If
        /// GetWorkingDirectory fails, ".." is simply removed.
        /// </summary>
        public string InitLink(string sLinkODMAID)
        {
            string sPath = "";
            try
            {
                Integrator.I.OpenReference(sLinkODMAID, out sPath);
                if (string.IsNullOrEmpty(sPath)) sPath = "";
                else sPath = sPath.Replace("..", this.GetWorkingDirectory());
            }
            catch (Exception)
            {
            }

            return sPath;

        }

        /// <summary>
        /// bLocalOpen is an out value of the interop call; on an exception the path stays empty.
        /// </summary>
        public string SelectAndOpenDocuments(ref bool bLocalOpen, string sTitle, string sFilter)
        {
            string sPath = "";
            try
            {
                Integrator.I.SelectAndOpenDocuments(out sPath, out bLocalOpen, sTitle, sFilter);
            }
            catch (Exception)
            {
            }
            return sPath;
        }

        /// <summary>
        /// The getter returns the cached flag read in Initialize or stored by the last set, without
        /// querying again.
        /// </summary>
        public bool DMSOFF
        {
            get { return m_bDMSOFF; }
            // The cache takes the new value only when the write succeeds; a failed write forces
            // the cache to false.
            set
            {
                try
                {
                    Integrator.I.DMSOFF = value;
                    m_bDMSOFF = value;
                }
                catch (Exception)
                {
                    m_bDMSOFF = false;
                }
            }
        }


        /// <summary>
        /// Read once during Initialize; there is no setter, and the value is not refreshed
        /// afterwards.
        /// </summary>
        public bool GeneralDMSOFF
        {
            get
            {
                return m_bGeneralDMSOFF;
            }
        }

        /// <summary>
        /// Same result mapping as OpenDocumentDialog without a failure flag: a path gives true, a
        /// null path with openLocal true gives false, and otherwise bOpenLocal is set and true is
        /// returned. The final true is a literal argument.
        /// </summary>
        public bool CopyOutFileDialog(ref string sLocalPath, ref bool bOpenLocal, string sDlgTitle, string sFilter)
        {
            string localPath = sLocalPath;
            bool openLocal = false;
            try
            {

                Integrator.I.CopyOutDocumentDlg(out localPath, out openLocal, sDlgTitle, sFilter, true);
            }
            catch (Exception)
            {
                return false;
            }
            if (localPath != null)
            {
                sLocalPath = localPath;
                return true;
            }
            //cancell
            if (openLocal)
                return false;
            //open local
            bOpenLocal = true;
            return true;
        }

        /// <summary>
        /// Sends a "KEY=VALUE" setting through SetDocumentInfo on the placeholder document ID. For
        /// example, false sends "DOC_ENTER_DOCUMENTOPEN_MODE=OFF". There is no try/catch, so
        /// failures propagate.
        /// </summary>
        public void EnableDocumentCache(bool bEnable)
        {
            Integrator.I.SetDocumentInfo(ODMAConst.DOC_DUMMY_PARAM_DOC_ID, OdmaDocumentInfoTypes.odmaDocumentInfo3,
                ODMAConst.DOC_ENTER_DOCUMENTOPEN_MODE + ODMAConst.DOC_SET_INFO_SEPARATOR
                + (bEnable ? ODMAConst.DOC_GENERAL_ON : ODMAConst.DOC_GENERAL_OFF));
        }

        /// <summary>
        /// Returns false when the writeability query fails.
        /// </summary>
        public bool FileCanBeCheckedOut(string sDocODMAID)
        {
            bool bFlag = false;
            try
            {
                bFlag = Integrator.I.IsDocumentWriteable(sDocODMAID);
            }
            catch (Exception)
            {

            }
            return bFlag;
        }

        /// <summary>
        /// The flag is inverted because the key disables the button: enabling sends
        /// "DOC_OPEN_DISABLE_OPEN_FROM_DISK_BTN=NO" and disabling sends "=YES".
        /// </summary>
        public void EnableOpenFromDiskBtn(bool bEnable)
        {
            Integrator.I.SetDocumentInfo(ODMAConst.DOC_DUMMY_PARAM_DOC_ID, OdmaDocumentInfoTypes.odmaDocumentInfo3,
                ODMAConst.DOC_OPEN_DISABLE_OPEN_FROM_DISK_BTN + ODMAConst.DOC_SET_INFO_SEPARATOR
                + (bEnable ? ODMAConst.DOC_GENERAL_NO : ODMAConst.DOC_GENERAL_YES));
        }

        /// <summary>
        /// Any failure reports the document as not up to date.
        /// </summary>
        public bool IsDocumentUpToDate(string sDocumentODMAID)
        {
            bool bUpToDate = false;
            try
            {
                Integrator.I.IsDocumentUpToDate(sDocumentODMAID, out bUpToDate);
            }
            catch (System.Exception)
            {
            }

            return bUpToDate;
        }

        /// <summary>
        /// A returned ID gives true. A null ID with bOpenLocalExist false sets bOpenLocal and gives
        /// true. A null ID with bOpenLocalExist true, or an exception, gives false. The ref ID and
        /// bReadOnly are overwritten because the call takes them as out.
        /// </summary>
        public bool SelectDocumentDlg(ref string sDocumentODMAID, ref bool bReadOnly, ref bool bOpenLocal, string sDlgTitle, string sFilter, uint lFlags)
        {
            bool bOpenLocalExist = false;
            try
            {
                Integrator.I.SelectDocumentDlgEx(out sDocumentODMAID, out bReadOnly, out bOpenLocalExist, sDlgTitle, sFilter, lFlags);
                if (sDocumentODMAID != null)
                    return true;


                //cancell
                if (!bOpenLocalExist)
                {
                    //open local
                    bOpenLocal = true;
                    return true;
                }
            }
            catch (Exception )
            {
            }
            return false;
        }

        /// <summary>
        /// True only when the permission mask includes every odmaWRITE bit and the status is
        /// neither "OX" nor "IF"; any failure gives false.
        /// </summary>
        public bool FileCanBeWritten(string sDocumentODMAID)
        {
            uint imode = 0;
            string sStatus = "";
            try
            {
                Integrator.I.GetDocumentPermissions(sDocumentODMAID, out imode);
                uint uicheck = (uint)OdmaFileModes.odmaWRITE;
                // Masking before comparing means other permission bits in imode do not affect the
                // check.
                if ((uicheck) == (imode & uicheck))
                {
                    Integrator.I.GetDocumentStatus(sDocumentODMAID, out sStatus);
                    if (("OX" != sStatus) && ("IF" != sStatus))
                        return true;
                }

            }
            catch

            {
            }
            return false;
        }

        /// <summary>
        /// Looks the property up by local file path; bFindInRichProject is passed through, and any
        /// failure gives an empty string.
        /// </summary>
        public string GetProjectStringProperty(string sLocalFilePath, Guid PropertyGUID, Int32 lPropertyID, bool bFindInRichProject)
        {
            string sValue = "";
            try
            {
                Integrator.I.GetProjectStringPropertyByFilePath(sLocalFilePath, PropertyGUID, lPropertyID, bFindInRichProject, out sValue);

            }
            catch (Exception)
            {
            }
            return sValue;
        }

        /// <summary>
        /// Returns false when the interop set call throws.
        /// </summary>
        public bool SetProjectStringProperty(string sLocalFilePath, Guid PropertyGUID, Int32 lPropertyID, string sValue, bool bSetForRichProject)
        {
            try
            {
                Integrator.I.SetProjectStringPropertyByFilePath(sLocalFilePath, PropertyGUID, lPropertyID, sValue, bSetForRichProject);

            }
            catch (Exception)
            {
                return false;
            }
            return true;

        }

        /// <summary>
        /// Errors are swallowed, so this can be called even when the server is not running.
        /// </summary>
        public void StopDDEServer()
        {
            try
            {
                Integrator.I.StopDDEServer();
            }
            catch (Exception)
            {

            }


        }

        public bool SetApplicationKey(string sApplicationName)
        {
            try
            {
                Integrator.I.ApplicationKey = sApplicationName;
            }
            catch (Exception ex)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Write-only property; failures of the interop call are ignored.
        /// </summary>
        public bool DisableDSSwitchOnRelogin
        {
            set
            {
                try
                {
                    Integrator.I.DisableDSSwitchOnRelogin(value);
                }
                catch (Exception)
                {
                }
            }
        }

        /// <summary>
        /// Fetched lazily and cached. An empty or null result, or a failed fetch, leaves the cache
        /// empty, so the next read tries again.
        /// </summary>
        public string PWRegistryKey
        {
            get
            {
                try
                {
                    if (string.IsNullOrEmpty(m_sPWRegistryKey))
                        m_sPWRegistryKey = Integrator.I.ProjectWiseRegistryKeyPath;

                }
                catch (Exception)
                {
                }
                return m_sPWRegistryKey;
            }

        }

        /// <summary>
        /// Failures are swallowed, so recording usage never interrupts the caller.
        /// </summary>
        public void RecordFeature(string sFeatureCommandID, string sLocalFilePath)
        {
            try
            {
                Integrator.I.RecordFeatureCommandUsageByDocPath(sFeatureCommandID, sLocalFilePath);

            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Any failure gives the initial empty string.
        /// </summary>
        public string GetFolderODMAID(string sLocalFolderPath)
        {
            string sFolderODMAID = "";
            try
            {
                sFolderODMAID = Integrator.I.GetFolderOdmaidFromPath(sLocalFolderPath);

            }
            catch (Exception)
            {
            }
            return sFolderODMAID;
        }

        #endregion

        #region Listener

        /// <summary>
        /// DDE sink registered by Initialize. Both callbacks raise DDEOpenEvent: the one-argument
        /// form leaves ReadOnly null, and the two-argument form maps 0 to false and any other
        /// value, such as 2, to true.
        /// </summary>
        class PWDocumentOpenListener : pwintegrator.Interop._DDEServerEvents2, pwintegrator.Interop.IwpsWOdm_DDEServerEvents2, pwintegrator.Interop.IwpsWOdm_DDEServerEvents
        {
            #region Public Interface impelemtation
            #region Members

            /// <summary>
            /// This nested delegate is a separate type from the outer public DDEOpenEventHandler
            /// despite having the same signature.
            /// </summary>
            internal delegate void DDEOpenEventHandler(object sender, OpenEventArgs e);
            internal event DDEOpenEventHandler DDEOpenEvent;
            #endregion

            #region Methods
            public virtual void OnDDEOpenDocument(string sOdmaID)
            {
                DDEOpenEvent(this, new OpenEventArgs(sOdmaID));

            }

            public virtual void OnDDEOpenDocument2(string sOdmaID, int readOnly)
            {
                DDEOpenEvent(this, new OpenEventArgs(sOdmaID, readOnly != 0));

            }

            #endregion
            #endregion
        }

        /// <summary>
        /// One instance per polled master document. It remembers the master path so that change
        /// notifications can say which document they belong to.
        /// </summary>
        class ReferncesChangeListener : IwpsWOdm_ReferencePollingSinkModified
        {

            private string m_sMasterPath;
            internal delegate void ReferenceChangedEventHandler(object sender, ReferenceChangedEventArgs e);
            internal event ReferenceChangedEventHandler ReferenceChanged;

            public ReferncesChangeListener(string sMasterPath)
            {
                m_sMasterPath = sMasterPath;
            }

            /// <summary>
            /// referenceODMAIDs points to referenceCount native pointers to ANSI strings. They are
            /// copied into managed strings, so nothing native is kept. A count of 0 yields an empty
            /// list. The lock serializes callbacks on this listener.
            /// </summary>
            public void Changed(IntPtr referenceODMAIDs, int referenceCount)
            {
                lock (this)
                {

                    IntPtr[] AddrArr = new IntPtr[referenceCount];
                    // Copies the pointer array itself; each pointer is then converted to a string
                    // one by one.
                    Marshal.Copy(referenceODMAIDs, AddrArr, 0, referenceCount);
                    List<string> updatedRefsList = new List<string>(0);

                    for (int i = 0; i < referenceCount; i++)
                    {
                        updatedRefsList.Add(Marshal.PtrToStringAnsi(AddrArr[i]));

                    }
                    // StartReferencePolling subscribes before polling starts, so this event has a
                    // handler when callbacks arrive.
                    ReferenceChanged(this, new ReferenceChangedEventArgs(m_sMasterPath, updatedRefsList));

                }
            }

            public void IgnoreChanges(int IgnoreChanges)
            {
            }
        }

        #endregion

        #region Constants

        /// <summary>
        /// The values are joined as "KEY=VALUE" strings and sent through SetDocumentInfo by
        /// EnableDocumentCache and EnableOpenFromDiskBtn.
        /// </summary>
        private class ODMAConst
        {
            // Warning: values heavily used in this class. Don't change if you're not sure!
            public const string DOC_DUMMY_PARAM_DOC_ID = "::ODMA\\PWise\\DUMMY_PARAM_DOC_ID";

            // DOC_OPEN_DISABLE_OPEN_FROM_DISK_BTN values
            public const string DOC_OPEN_DISABLE_OPEN_FROM_DISK_BTN = "DOC_OPEN_DISABLE_OPEN_FROM_DISK_BTN";     // Template strings for IODMADocument::SetInfo

            public const string DOC_SET_INFO_SEPARATOR = "=";
            public const string DOC_GENERAL_ON = "ON";                         // for use with DMS_ENTER_DOCUMENTOPEN_MODE flag
            public const string DOC_GENERAL_OFF = "OFF";                        // for use with DMS_ENTER_DOCUMENTOPEN_MODE flag

            public const string DOC_GENERAL_YES = "YES";
            public const string DOC_GENERAL_NO = "NO";

            public const string DOC_ENTER_DOCUMENTOPEN_MODE = "DOC_ENTER_DOCUMENTOPEN_MODE";


        }
        #endregion
        #region Members

        /// <summary>
        /// Cached copy of the DMSOFF flag; false when it could not be read or written.
        /// </summary>
        private bool m_bDMSOFF;
        private bool m_bGeneralDMSOFF;

        /// <summary>
        /// An empty value means not yet fetched; PWRegistryKey fills it on demand.
        /// </summary>
        private string m_sPWRegistryKey = "";

        private PWDocumentOpenListener.DDEOpenEventHandler m_DDEOpenListenerDelegate;
        private PWDocumentOpenListener m_DDEOpenListener;
        private string m_sIntegratedApplication;
        private IntPtr m_lAppHWND;
        private bool m_bProviderInitialized;
        /// <summary>
        /// Maps a lower-cased master path to its ReferncesChangeListener. Entries are added only
        /// after polling has started successfully and are removed by StopReferencePolling.
        /// </summary>
        private Hashtable m_Listeners = new Hashtable();

        #endregion

        #region Definitions

        #region Delegates

        /// <summary>
        /// The public delegate types behind the provider's three events.
        /// </summary>
        public delegate void DDEOpenEventHandler(object sender, OpenEventArgs e);
        public delegate void ReferenceChangedEventHandler(object sender, ReferenceChangedEventArgs e);
        public delegate void ConnectionLostEventHandler(object sender, EventArgs e);
        #endregion

        #region OpenEventArgs Class
        /// <summary>
        /// Carries the ODMA ID of a DDE open request. ReadOnly is null when the request carried no
        /// read-only flag.
        /// </summary>
        public class OpenEventArgs : EventArgs
        {
            #region Methods

            public OpenEventArgs(string sOdmaID)
            {

                OdmaID = sOdmaID;
            }

            public OpenEventArgs(string sOdmaID, bool? readOnly)
            {

                OdmaID = sOdmaID;
                ReadOnly = readOnly;
            }
            #endregion

            #region Members
            public string OdmaID;
            public bool? ReadOnly = null;
            #endregion
        }
        #endregion

        #region ReferenceChangedEventArgs Class
        /// <summary>
        /// Holds the updated list by reference, so every handler sees the same list instance.
        /// </summary>
        public class ReferenceChangedEventArgs : EventArgs
        {
            #region Methods

            public ReferenceChangedEventArgs(string sMasterPath, List<string> sUpdatedRefsList)
            {
                MasterPath = sMasterPath;
                UpdatedRefsList = sUpdatedRefsList;

            }
            #endregion

            #region Members

            public string MasterPath;
            public List<string> UpdatedRefsList;
            #endregion
        }
        #endregion

        #region ReferenceInformation Class
        /// <summary>
        /// DocumentODMAID is resolved from documentGuid on first read and cached. An empty result
        /// is retried on the next read. The getter has no try/catch, and documentGuid must be set
        /// before it is read.
        /// </summary>
        public class ReferenceInformation
        {
            #region Public Properties

            public Guid documentGuid;

            private string m_ODMAID;
            public string DocumentODMAID
            {
                get
                {
                    if (string.IsNullOrEmpty(m_ODMAID))
                    {
                        m_ODMAID = Integrator.I.GetODMAIdByGUID(documentGuid);
                    }
                    return m_ODMAID;
                }
            }

            public UInt64 ElementID;
            public UInt64 Type;
            #endregion
        }
        #endregion

        #endregion
    }
}
