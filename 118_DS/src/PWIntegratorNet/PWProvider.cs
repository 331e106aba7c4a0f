using System;
using System.Configuration;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.IO;
using System.Threading;
using System.Diagnostics;
using System.Windows.Forms;
using pwintegrator.Interop;

namespace PWIntegratorNet
{
    /// <summary>
    /// Provides communication between the host application and ProjectWise
    /// </summary>
    public class PWProvider
    {

        private bool m_bDMSOFF;
        private bool m_bGeneralDMSOFF;
        private PWDocumentOpenListener.DDEOpenEventHandler m_DDEOpenListenerDelegate;
        private PWDocumentOpenListener m_DDEOpenListener;
        private string m_sIntegratedApplication;
        private IntPtr m_lAppHWND;
        private bool m_bProviderInitialized;

        private class ODMAConst
        {
            public const string DOC_DUMMY_PARAM_DOC_ID = "::ODMA\\PWise\\DUMMY_PARAM_DOC_ID";
            public const string DOC_OPEN_DISABLE_OPEN_FROM_DISK_BTN = "DOC_OPEN_DISABLE_OPEN_FROM_DISK_BTN";
            public const string DOC_SET_INFO_SEPARATOR = "=";
            public const string DOC_GENERAL_ON = "ON";
            public const string DOC_GENERAL_OFF = "OFF";
            public const string DOC_GENERAL_YES = "YES";
            public const string DOC_GENERAL_NO = "NO";
            public const string DOC_ENTER_DOCUMENTOPEN_MODE = "DOC_ENTER_DOCUMENTOPEN_MODE";
        }

        private string m_sPWRegistryKey = "";
        private Hashtable m_Listeners = new Hashtable();

        /// <summary>
        /// Delegate for the notification that the connection with the PW server is lost
        /// </summary>
        public delegate void ConnectionLostEventHandler(object sender, EventArgs e);

        /// <summary>
        /// Delegate for the notification that a document is to be opened from PW explorer
        /// </summary>
        public delegate void DDEOpenEventHandler(object sender, OpenEventArgs e);

        /// <summary>
        /// Delegate for the notification that references of a master document have changed
        /// </summary>
        public delegate void ReferenceChangedEventHandler(object sender, string sMasterOdmaid, List<string> sUpdatedRefsList);

        /// <summary>
        /// Event handler to do a custom opening of document sent from PW explorer; pass in the OdmaID
        /// </summary>
        public event DDEOpenEventHandler OpenFromPWEEvent;

        /// <summary>
        /// Event handler called when the connection with PW server is lost
        /// </summary>
        public event ConnectionLostEventHandler ServerConnectionLost;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="sApplication">String containing the name of the calling application - do not localize</param>
        /// <param name="hWnd">The window handle that will contain any dialogs</param>
        public PWProvider(string sApplication, IntPtr hWnd)
        {
            try
            {
                m_bProviderInitialized = false;
                m_DDEOpenListener = new PWDocumentOpenListener();
                m_DDEOpenListenerDelegate = new PWDocumentOpenListener.DDEOpenEventHandler(OnDDEOpenDocument);
                m_sIntegratedApplication = sApplication;
                m_lAppHWND = hWnd;
                Initialize();
            }
            catch (Exception e)
            {
                Trace.WriteLine("PWAPIWrapper creation failed:" + e.Message);
            }
            WriteMessage(LOGGER_SEVERITY.LOG_TRACE, "PWAPIWrapper creation complete");
        }

        /// <summary>
        /// Initializes the provider, registering the events handling and entering ODMA mode
        /// </summary>
        public bool Initialize()
        {
            try
            {
                if (!m_bProviderInitialized)
                {
                    Integrator.I.InitializeEx(m_sIntegratedApplication, m_DDEOpenListener, m_lAppHWND.ToInt64());
                    m_DDEOpenListener.DDEOpenEvent += m_DDEOpenListenerDelegate;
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
            catch (Exception e)
            {
                m_bProviderInitialized = false;
                m_bDMSOFF = false;
                Trace.WriteLine("PWAPIWrapper initialization failed:" + e.Message);
                return false;
            }
            return true;
        }


        /// Uninitializes the provider, unregisters all the events handling and exits ODMA mode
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
        /// Handles the m_DDEOpenListenerDelegate "Open Document Event"
        /// </summary>
        /// <param name="sender">The publisher of the event</param>
        /// <param name="e">The event which listeners receive</param>
        public virtual void OnDDEOpenDocument(object sender, OpenEventArgs e)
        {
            DDEOpenEventHandler handler = OpenFromPWEEvent;
            if (handler != null)
            {
                handler(this, new OpenEventArgs(e.OdmaID, e.ReadOnly));
            }
        }

        /// <summary>
        /// Notify the integrator that a login dialog box has been presented to the end user
        /// </summary>
        public bool Login(IntPtr hwnd)
        {
            try
            {
                Integrator.I.Login(hwnd.ToInt64());
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        #region Create/Open/Close Documents

        /// <summary>
        /// Copies a local document to the Document Folder that is currently selected in ProjectWise
        /// </summary>
        /// <param name="sLocalFilePath">Absolute path of the existing local file</param>
        /// <param name="lApplicationID">The PW application id of the copied file</param>
        /// <returns>On success, the ODMAID of the new document. On failure, empty string.</returns>
        public string CreateDocument(string sLocalFilePath, int lApplicationID)
        {
            string sFilePath = "";
            string sDocumentODMAID = "";
            try
            {
                Integrator.I.CreateDocumentEx(sLocalFilePath, out sFilePath, out sDocumentODMAID, lApplicationID);
            }
            catch (Exception)
            { }
            return sDocumentODMAID;
        }

        /// <summary> 
        /// Opens the PW Open Document Dialog and, if successful, returns the local path to identify the document for later calls.
        /// </summary>
        /// <param name="sLocalPath">In: The local path of a saved document to be passed, if any. Out: The path of the loaded document.</param>
        /// <param name="bReadOnly">In: The default to set for the checkbox, if there is one. Out: The value of the checkbox.</param>
        /// <param name="bOpenLocal">True if the document was (must be) opened in local mode</param>
        /// <param name="sDlgTitle">String containing the title of dialog box to display, may be empty</param>
        /// <param name="sFilter">Semi-colon separated file extensions (e.g. ".doc;.docx;.dot;.dotx"), pass an empty string to get all files listed, -fs- for ActiveWorkspace::Folder</param>
        /// <param name="bFailed">Output Value:out Parameter that reports an error condition, if any</param>
        /// <returns>True if the save was not cancelled and no error occurred</returns>
        public bool OpenDocumentDialog(ref string sLocalPath, ref bool bReadOnly, ref bool bOpenLocal, string sDlgTitle, string sFilter, ref bool bFailed)
        {
            string sPath = sLocalPath;
            bool bCancel = false;
            bFailed = false;
            try
            {
                // LocalPath is the string containing the opened document on
                // return from the function, the document path is the path 
                // for the document to be opened
                Integrator.I.OpenDocumentDlgEx(out sPath, ref bReadOnly, out bCancel, sDlgTitle, sFilter);
            }
            catch (Exception e)
            {
                bFailed = true;
                WriteMessage(LOGGER_SEVERITY.LOG_TRACE, "OpenDocumentDialog failed:" + e.Message);
                return false;
            }
            if (null != sPath)
            {
                sLocalPath = sPath;
                return true;
            }
            else if (bCancel)
            {
                return false;  // the user has cancelled
            }
            bOpenLocal = true;
            return true; //user chose to open local but this document is not in PW -- client should open
        }
        /// <summary>
        /// Wrapper method for CheckInDocument and CloseDocument
        /// </summary>
        /// <param name="sLocalPath">Local path of the file to close</param>
        /// <param name="bCheckinNow">true to check-in, false to close. Only applies when bSilent is false</param>
        /// <param name="bSilent">true to close and check-in silently, ignoring bCheckinNow</param>
        /// <param name="bWithComDlg">true to display comment dialog for silent close and check-in</param>
        public bool CheckIn(string sLocalPath, bool bCheckinNow, bool bSilent, bool bWithComDlg)
        {
            Application.DoEvents();
            lock (this)
            {
                if (bSilent)
                {
                    if (bWithComDlg)
                    {
                        try
                        {
                            Integrator.I.CloseDocumentAndCheckIn(LocalPathToODMAID(sLocalPath));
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
                            Integrator.I.SilentCheckin(sLocalPath, "");
                        }
                        catch (Exception)
                        {
                            return false;
                        }
                    }
                }
                else if (bCheckinNow)
                {
                    try
                    {
                        // simulate the user choosing 'Checkin' from the ProjectWise close/checkin dialog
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
                        // simulate the user choosing 'Close' from the ProjectWise close/checkin dialog
                        Integrator.I.CloseDocument(sLocalPath, 0);
                    }
                    catch (Exception)
                    {
                        return false;
                    }
                }
                return true;
            }
        }

        /// <summary>
        /// Opens the ProjectWise document with the specified ODMAID
        /// </summary>
        /// <param name="sDocumentODMAID">String containing the document's ODMAID</param>
        /// <param name="bIsReadOnly">In:Determines if the document must be opened read-only (e.g. satellites)
        ///  Out: True if the file is opened read-only </param>
        /// <param name="bSilent">No dialogs for checking out</param>
        /// <param name="bCancelled">Set to true if user cancelled</param>
        /// <param name="forceWriteOpen">Force writable open when silent</param>
        /// <returns>Returns the complete path and filename of the document</returns>
        public string OpenDocumentReadWrite(string sDocumentODMAID, ref bool bIsReadOnly, bool bSilent, ref bool bCancelled, bool forceWriteOpen)
        {
            const int E_ABORT = unchecked((int)0x80004004);
            string sFilePath = "";
            bIsReadOnly = false;
            bCancelled = false;

            try
            {
                Integrator.I.OpenDocumentEx2(sDocumentODMAID, out sFilePath, ref bIsReadOnly, bSilent, forceWriteOpen);
                if (null == sFilePath)
                {
                    sFilePath = "";
                }
            }
            catch (COMException comEx)
            {
                if (E_ABORT == comEx.ErrorCode)
                {
                    bCancelled = true;
                }
            }
            catch (Exception)
            {
                // ignore it since we will check for document path and return either the path or an empty string anyway
            }
            return sFilePath;
        }

        /// <summary>
        /// Close a working copy of a document
        /// </summary>
        public bool CloseDocument(string sLocalPath)
        {
            try
            {
                // 1 is the flag for checkin imidiately
                Integrator.I.CloseDocument(sLocalPath, 1);
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Open a ProjectWise docuemnt in read only mode
        /// </summary>
        /// <param name="sDocumentODMAID">String containing the ODMAID that identifies the document</param>
        /// <param name="bIsSatellite">Do not close it off later</param>
        /// <returns>On success, the complete path and filename of the document to open. On failure, empaty string.</returns>
        public string OpenDocumentReadonly(string sDocumentODMAID, bool bIsSatellite)
        {
            string sFilePath = ""; // full path of file name to be returned
            bool bReadOnly = true; // parameter to be passed into OpenDocument
            try
            {
                // Check if we received a path back from the PW client
                string sLocalPath = Integrator.I.GetDocumentPathByODMAId(sDocumentODMAID);
                if (!string.IsNullOrEmpty(sLocalPath) && !bIsSatellite)
                {
                    // need to close off the original document if open before open a read-only copy
                    // so that the original does not become read-only too
                    Integrator.I.CloseDocument(sLocalPath, 1); // 1 is the flag for checkin imidiately
                }
                // we get the local path that we return in sFilePath parameter
                Integrator.I.OpenDocument(sDocumentODMAID, out sFilePath, ref bReadOnly);
                if (sFilePath == null || !System.IO.File.Exists(sFilePath))
                {
                    sFilePath = "";
                }
            }
            catch (Exception)
            {
                // ignore it since we will check for document path and return either the path or an empty string anyway
            }
            return sFilePath;
        }

        /// <summary>
        /// Notify PW to release the ODMAID used to open a document
        /// </summary>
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
        /// Determines if the document is managed by PW
        /// </summary>
        /// <param name="sFilePath">Document path</param>
        /// <returns>True if the document is under PW control, otherwise false.</returns>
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

        #endregion

        #region Manage Documents and Satellites

        /// <summary> 
        /// Calls the Server Lock function 
        /// </summary>
        /// <param name="sDocumentODMAID">String containing the ODMAID of the file to lock</param>
        /// <returns>Success: CANCEL if cancelled by user, SUCCESS otherwise; Failure: NOT_CONNECTED, FAIL</returns>
        public FileDialogResult LockDocument(string sDocumentODMAID)
        {
            FileDialogResult result = FileDialogResult.Fail;
            try
            {
                //get the updated status
                result = Integrator.I.LockDocument(sDocumentODMAID);
                if ((FileDialogResult.NotConnected == result) && ServerConnectionLost != null)
                {
                    ServerConnectionLost(this, null);
                }
            }
            catch (Exception)
            {
            }
            return result;
        }

        /// <summary> 
        /// Unlocks the document under ProjectWise control. 
        /// </summary>
        /// <param name="sDocumentODMAID">String containing the ODMAID of the file to unlock</param>
        /// <param name="bAcceptChanges">Indicates if the changes must be saved if there were any</param>
        /// <returns>Success: CANCEL if cancelled by user, SUCCESS otherwise; Failure: NOT_CONNECTED, FAIL</returns>
        public FileDialogResult UnlockDocument(string sDocumentODMAID, bool bAcceptChanges)
        {
            FileDialogResult result = FileDialogResult.Fail;
            try
            {
                result = Integrator.I.UnlockDocument(sDocumentODMAID, bAcceptChanges);
                if (FileDialogResult.NotConnected == result && ServerConnectionLost != null)
                {
                    ServerConnectionLost(this, null);
                }
            }
            catch (Exception)
            {
            }
            return result;
        }

        /// <summary> 
        /// Determines if the document is in read-only mode.
        /// </summary>
        /// <param name="sDocumentODMAID">String containing the ODMAID of the file to check status on</param>
        /// <returns>True if read-only, false if writable. If file cannot be found, returns false.</returns>
        public bool IsDocumentReadOnly(string sDocumentODMAID)
        {
            try
            {
                return Integrator.I.IsDocumentReadOnly(sDocumentODMAID);
            }
            catch (Exception)
            {
                // ignore since no error reporting
            }
            return false;
        }

        /// <summary> 
        /// Determines if document is checked out to the user logged in. 
        /// </summary>
        /// <param name="sDocumentODMAID">String containing the ODMAID of the file to check out</param>
        /// <returns>True if document is checked out to the logged in user, false otherwise</returns>
        public bool IsOutToMe(string sDocumentODMAID)
        {
            try
            {
                return Integrator.I.IsDocumentOutToMe(sDocumentODMAID);
            }
            catch (Exception)
            {
                // ignore since no error reporting
            }
            return false;
        }

        /// <summary>
        /// Returns the ODMA ID of a document stored locally based on its path.
        /// </summary>
        /// <param name="sLocalPath">String containing the document's absolute path</param>
        /// <returns>On success, the ODMAID for the specified document. On failure, returns empty string.</returns>
        public string LocalPathToODMAID(string sLocalPath)
        {
            string sODMAID = "";
            try
            {
                sODMAID = Integrator.I.GetDocumentODMAId(sLocalPath);
            }
            catch (Exception)
            {
            }
            if (sODMAID == null || sODMAID == "")
            {
                // try again with the lookup by local path
                return GetOdmaID(sLocalPath);
            }
            return sODMAID;
        }

        /// <summary>
        /// Returns the path of the local copy of the specified document
        /// </summary>
        /// <param name="sDocumentODMAID">String containing the document's ODMAID</param>
        /// <returns>On success, the absolute path of the document. On failure, returns empty string.</returns>
        public string ODMAIDToLocalPath(string sDocumentODMAID)
        {
            string sLocalPath = "";
            try
            {
                sLocalPath = Integrator.I.GetDocumentPathByODMAId(sDocumentODMAID);
            }
            catch (Exception)
            {
                return "";
            }
            if (sLocalPath != null)
            {
                return sLocalPath;
            }
            return "";
        }

        /// <summary>
        /// Returns the moniker of a document managed by PW (local or not)
        /// </summary>
        /// <param name="sDocumentODMAID">String containing the document's ODMAID to query on</param>
        /// <returns>On success, the moniker used to identify a document to PW. On failure, returns empty string.</returns>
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
        /// Passes through a message received from the client saying that a document has been modified and needs saving.
        /// </summary>
        /// <param name="sDocumentODMAID">String containing the ODMAID of the document being saved</param>
        /// <returns>Success: true if the operation completed successfully, false otherwise</returns>
        public bool SaveDocument(string sDocumentODMAID)
        {
            try
            {
                string sDocPath = Integrator.I.GetDocumentPathByODMAId(sDocumentODMAID);
                Integrator.I.SaveDocument(sDocPath);
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary> 
        /// Updates the server copy with the local changes. 
        /// </summary>
        /// <param name="sLocalPath">Path of the file to update the server copy with</param>
        /// <param name="bShowCommentDlg">True to display comments dialog, false otherwise</param>
        /// <returns>True if the synchronization completed fine, false otherwise</returns>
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

        /// <summary> 
        /// Asks the client to purge a copy of a document from the workspace. 
        /// </summary>
        /// <param name="sDocumentODMAID">String containing the ODMAID of the document to be purged</param>
        /// <returns>True if the operation completed successfully, false otherwise</returns>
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
        /// Determines if the document has been modified locally
        /// </summary>
        /// <param name="sDocumentODMAID">String containing the ODMAID of the document to check</param>
        /// <param name="bModified">Parameter of type boolean that will contain the return value</param>
        /// <returns>True if bModified is valid, false otherwise</returns>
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
        /// Opens the PW Save As dialog and, if successful, returns the local path where the document should be saved.
        /// </summary>
        /// <param name="sCurrentFilePath">String containing the current document path</param>
        /// <param name="sExtenstion">String containing document extension(s)</param>
        /// <param name="sDescription">String containing the file description</param>
        /// <returns>The new path if everything went fine, the old path otherwise</returns>
        public string SaveAsDialog(string sCurrentFilePath, string sExtenstion, string sDescription)
        {
            string sExt = sExtenstion;                      // the filter for the dialog
            string sDescr = sDescription;                   // description of the extensions
            string sNewLocalPath = sCurrentFilePath;        // non-null string that contains the path where to save a document
            string sSavePath = sCurrentFilePath;
            bool bCancelled = false;
            uint lNewFileSizeInBytes = 0;                   // specifies the size of the saved file 
            try
            {
                Integrator.I.SaveDocumentAsDlg(System.IO.Path.GetFileNameWithoutExtension(sCurrentFilePath),  // proposed file name
                    ref lNewFileSizeInBytes,                    // the file size in Byte
                    ref sExt,			                        // the filter extensions
                    ref sDescr,			                        // description of the types of files filtered
                    1,
                    ref sNewLocalPath,                          // the string containing the new path
                    out bCancelled);
                if (!string.IsNullOrEmpty(sNewLocalPath))
                {
                    if (bCancelled)
                    {
                        sSavePath = sNewLocalPath;
                    }
                }
            }
            catch (Exception)
            {
            }
            return sSavePath;
        }

        private void ComplecteExtWithDescription(string[] sArrExt, string[] sArrDescr, ref string[] sArrExtDescr)
        {
            for (int i = 0; i < sArrExt.Length; i++)
            {
                string sExtDescr = sArrDescr.GetValue(i) as string;
                string sExt = sArrExt.GetValue(i) as string;
                Array.Resize(ref sArrExtDescr, i + 1);

                if (sExtDescr != "" && !sExt.Contains("/"))
                {
                    string sFilterExt = "(*" + sExt + ")";

                    if (sExtDescr.Contains(sFilterExt))
                    {
                        sExtDescr = sExtDescr.Replace(sFilterExt, "");
                    }

                    sArrExtDescr.SetValue(sExt + "/" + sExtDescr, i);
                }
                else
                {
                    sArrExtDescr.SetValue(sExt, i);
                }
            }
        }
        /// <summary> 
        /// Opens the PW Save As dialog and, if successful, returns the local path where the document should be saved.
        /// </summary>
        /// <param name="sCurrentFilePath">String containing the current document path</param>
        /// <param name="sArrExt">String Array containing documents valid extentions</param>
        /// <param name="sArrDescr">String Array containing documents valid extentions descriptions</param>
        /// <param name="sNewPath">String containing the new path if everything went fine, actual path otherwise</param>
        /// <param name="bProcessInApp">bool Returns out true if the document should be processed in the application</param>
        /// <returns>True if everything went fine, false otherwise</returns>
        public bool SaveAsDialog(string sCurrentFilePath, string[] sArrExt, string[] sArrDescr, ref string sNewPath, ref bool bProcessInApp)
        {
            string sNewLocalPath = sCurrentFilePath;        // non-null string that contains the path where to save a document
            bool bCancelled = false;
            uint lNewFileSizeInBytes = 0;                   // specifies the size of the saved file 
            try
            {
                lNewFileSizeInBytes = 0;
                //Complete the extensions array with their descriptions if empty

                string[] sTmpArrExtDescr = new string[] { "" };
                ComplecteExtWithDescription(sArrExt, sArrDescr, ref sTmpArrExtDescr);

                Integrator.I.SaveDocumentAsDlg2(sCurrentFilePath,        // proposed file name
                    ref lNewFileSizeInBytes,                /* OUT, the file size in Byte */
                    ref sTmpArrExtDescr,			            // extensions with their descriptions
                    ref sArrDescr,				            // description of the types of files filtered
                    ref sNewLocalPath,                           // sNewLocalPath is the string containing the new path
                    out bCancelled);
            }
            catch (Exception)
            {
                return false;
            }
            if (!string.IsNullOrEmpty(sNewLocalPath))
            {
                if (bCancelled)
                {
                    sNewPath = sNewLocalPath;
                    return true;
                }
            }
            if (bCancelled)
                return false;
            bProcessInApp = true;
            return true;
        }

        /// <summary>
        /// Opens the PW Save As dialog and, if successful, returns the local path to open/process.
        /// </summary>
        /// <param name="sCurrentFilePath">String containing the current document path</param>
        /// <param name="sArrExt">String Array containing documents valid extentions</param>
        /// <param name="sArrDescr">String Array containing documents valid extentions descriptions</param>
        /// <param name="sNewPath">String containing the path if everything went fine</param>
        /// <param name="bProcessInApp">Returns out true if the document should be processed in the application</param>
        /// <param name="lFilterIndex">Parameter that specifies the file filter to use, starting from 1</param>
        /// <returns></returns>
        public bool SaveAsDialog(string sCurrentFilePath, string[] sArrExt, string[] sArrDescr, ref string sNewPath, ref bool bProcessInApp, ref uint lFilterIndex)
        {
            string sNewLocalPath = sCurrentFilePath;        // non-null string that contains the path where to save a document
            bool bCancelled = false;
            try
            {
                //Complete the extensions array with their descriptions if empty
                string[] sTmpArrExtDescr = new string[] { "" };
                ComplecteExtWithDescription(sArrExt, sArrDescr, ref sTmpArrExtDescr);

                Integrator.I.SaveDocumentAsDlg2(sCurrentFilePath,        // proposed file name
                    ref lFilterIndex,			            // lFilterIndex is the index into the filter list
                    ref sTmpArrExtDescr,		            // extensions with their descriptions
                    ref sArrDescr,			                // description of the types of files filtered
                    ref sNewLocalPath,                           // sNewLocalPath is the string containing the new path
                    out bCancelled);
            }
            catch (Exception)
            {
                return false;
            }
            if (!string.IsNullOrEmpty(sNewLocalPath))
            {
                if (bCancelled)
                {
                    sNewPath = sNewLocalPath;
                    return true;
                }
            }
            if (bCancelled)
                return false;
            bProcessInApp = true;
            return true;
        }

        /// <summary> 
        /// Calls the ProjectWise delete dialog. 
        /// </summary>
        /// <param name="sLocalFilePath">String containing the absolute path of the file to be deleted</param>
        /// <returns>True if the operation was completed successfully, false otherwise</returns>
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

        /// <summary>
        /// Closes a document opened for edit, checks it in if there have been changes or not
        /// </summary>
        /// <param name="sLocalFilePath">String containing the absolute path of the file to close/check in</param>
        /// <returns>True if the operation completed successfully, false otherwise</returns>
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
        #endregion

        #region Manage References

        /// <summary> 
        /// Calls into ProjectWise to select a reference to attach or check in. 
        /// </summary>
        /// <param name="sDialogTitle">String containing the title of the dialog to be displayed. May be empty.</param>
        /// <param name="sFilter">Semi-colon separated file extensions (e.g. ".doc;.docx;.dot;.dotx")
        /// Pass an empty string to get all files listed, -fs- for ActiveWorkspace::Folder</param>
        /// <param name="sDocumentToHighlightOdmaId">String containing an optional ODMA ID of a document to highlight when a dialog is presented to the user</param>
        /// <param name="path">If the user cancels or there is an error, then this value will be empty. Otherwise, the path of the selected file.</param>
        /// <param name="odmaid">If the user cancels or there is an error, then this value will be empty. Otherwise, the ODMA ID of the selected file.</param>
        /// <returns>Success: CANCEL if cancelled by user, SUCCESS otherwise; Failure: NOT_CONNECTED, FAIL</returns>
        public FileDialogResult ReferenceSelectToAttach(string sDialogTitle, string sFilter, string sDocumentToHighlightOdmaId, out string path, out string odmaid)
        {
            odmaid = "";
            path = "";
            FileDialogResult result = FileDialogResult.Fail;
            try
            {
                EnableDocumentCache(false);
                result = Integrator.I.ReferenceSelectToAttachEx(sDialogTitle, sFilter, sDocumentToHighlightOdmaId, out path, out odmaid);
                if (FileDialogResult.NotConnected == result && ServerConnectionLost != null)
                {
                    ServerConnectionLost(this, null);
                }
            }
            catch (Exception)
            {
            }
            EnableDocumentCache(true);
            return result;
        }

        /// <summary>
        /// Creates a hard link (i.e reference) between the master document and the selected one,
        /// putting both under source control.
        /// </summary>
        /// <param name="masterDocumentPath">String containing the absolute path of the active master file</param>
        /// <param name="sRefODMAID">String containing the ODMA ID of the document to be referenced</param>
        /// <param name="lRefElmID">Unsigned long containing a unique ID for the reference; preserved across saves</param>
        /// <param name="referenceType">The type of reference</param>
        /// <returns>Success: true is returned if the operation  completed successfully false otherwise</returns>
        public bool ReferenceAttach(string masterDocumentPath, string sRefODMAID, ulong lRefElmID, ReferenceType referenceType)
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
        /// Attaches a _selected_ document as a reference to the active master document
        /// </summary>
        /// <param name="sMasterODMAID">String containing the ODMAID of the master file to attach the 
        /// link on if one is selected in the PWE, empty string if none is selected</param>
        /// <param name="sRefPath">String containing the absolute path of the selected file to be attached</param>
        /// <param name="lRefElmID">Unsigned long containing an unique ID for the link; preserved even with Save As calls</param>
        /// <param name="referenceType">The type of the reference</param>
        /// <returns>Success: true is returned if the operation  completed successfully false otherwise</returns>
        public bool ReferenceAttachSelected(string sMasterODMAID, string sRefPath, ulong lRefElmID, ReferenceType referenceType)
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
        /// Breaks the link between a master file and a reference
        /// </summary>	
        /// <param name="sMasterODMAID">String containing the ODMA ID of the master file</param>
        /// <param name="sRefODMAID">String containing the ODMA ID of the reference to be detached</param>
        /// <param name="lRefElmID">Unsigned long containing the unique ID for the link <see cref="ReferenceAttach"/></param>
        /// <returns>Success: true is returned if the operation  completed successfully false otherwise</returns>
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
        /// Opens the ProjectWise Reload Reference dialog to reload the out of date references 
        /// </summary>
        /// <param name="sMasterDocumentPath">String containing the absolute path on disk of the master document</param>
        /// <param name="sReloadedReferences">String array receiving the distinct ODMA IDs of the reloaded references</param>
        /// <param name="bSilent">true if no UI is to be shown</param>
        /// <returns>Success: true is returned if the operation  completed successfully false otherwise</returns>
        public bool DoReloadReferences(string sMasterDocumentPath, ref string[] sReloadedReferences, bool bSilent)
        {
            string[] sODMAIDS = null;

            ArrayList tempList = new ArrayList();
            try
            {
                Integrator.I.DoReloadReferences(sMasterDocumentPath, ref sODMAIDS, bSilent);

                if (sODMAIDS != null)
                {
                    foreach (string odmaId in sODMAIDS)
                    {
                        if (!tempList.Contains(odmaId))
                            tempList.Add(odmaId);
                    }
                    if (tempList.Count != 0)
                        sReloadedReferences = (string[])tempList.ToArray(typeof(string));
                }
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }


        /// <summary>
        /// Updates the given document's local copy from the server
        /// </summary>
        /// <param name="sODMAID">String containing the ODMA ID of the top level file to update</param>
        /// <param name="sDocumentPath">Out value from call</param>
        /// <param name="bUpdateReferences">Update indirect references too</param>
        /// <returns>Success: true is returned if the operation  completed successfully false otherwise</returns>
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
        /// Gets the list of references of the passed in master document, if any
        /// </summary>
        /// <param name="sMasterODMAID">String containing the ODMA ID of the master file</param>
        /// <returns>Success: Dictionary containing the collection indexed by element ID
        /// containing the information on each link
        /// null otherwise
        /// </returns>
        public IDictionary<ulong, ReferenceInformation> GetDocumentReferences(string sMasterODMAID)
        {
            try
            {
                object[] pvRetObj = null;
                Integrator.I.GetDocumentReferences(sMasterODMAID, ref pvRetObj);

                IDictionary<ulong, ReferenceInformation> oRefInfoList = new Dictionary<ulong, ReferenceInformation>();

                if (pvRetObj != null)
                {
                    foreach (pwintegrator.Interop.IReferenceInfo oRefInfo in pvRetObj)
                    {
                        ReferenceInformation refInfo = new ReferenceInformation();
                        refInfo.ElementID = oRefInfo.ElementID;
                        refInfo.documentGuid = oRefInfo.DocumentGuid;
                        refInfo.Type = (ulong)oRefInfo.Type;

                        oRefInfoList.Add(oRefInfo.ElementID, refInfo);
                    }
                }

                return oRefInfoList;
            }
            catch (Exception)
            {
            }
            return null;
        }

        /// <summary>
        /// Event handler called when a reference file has been modified locally
        /// </summary>
        public event ReferenceChangedEventHandler ReferenceChanged;

        /// <summary>
        /// Constructs a private polling listener and begins the polling on the references of the given document
        /// </summary>
        /// <param name="sMasterDocumentPath">String containing the absolute path of the master document</param>
        /// <param name="minutesBetweenPolling">Integer containing the minutes 
        /// between polling for change attempts</param>
        /// <returns>Success: true is returned if the operation  completed successfully false otherwise</returns>
        public bool StartReferencePolling(string sMasterDocumentPath, int minutesBetweenPolling)
        {
            try
            {
                ReferncesChangeListener listener = null;

                if (m_Listeners.Contains(sMasterDocumentPath.ToLower()))
                {
                    listener = m_Listeners[sMasterDocumentPath.ToLower()] as ReferncesChangeListener;
                    Integrator.I.StartReferencePolling(sMasterDocumentPath, listener, minutesBetweenPolling);
                }
                else
                {
                    listener = new ReferncesChangeListener(sMasterDocumentPath);
                    listener.ReferenceChanged += new ReferncesChangeListener.ReferenceChangedEventHandler(RefListener_ReferenceChanged);

                    Integrator.I.StartReferencePolling(sMasterDocumentPath, listener, minutesBetweenPolling);
                    m_Listeners.Add(sMasterDocumentPath.ToLower(), listener);
                }
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        private void RefListener_ReferenceChanged(object sender, string sMasterOdmaID, List<string> sUpdatedRefsList)
        {
            if (ReferenceChanged != null)
            {
                ReferenceChanged(this, sMasterOdmaID, sUpdatedRefsList);
            }
        }

        /// <summary>
        /// Stop the polling on the references of the given document
        /// </summary>
        /// <param name="sMasterDocumentPath">String containing the absolute path of the master document</param>
        /// <returns>Success: true is returned if the operation  completed successfully false otherwise</returns>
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

        /// <summary>
        /// Opens the reference without checking it out
        /// </summary>
        /// <param name="sMasterPath">String containing the absolute path of the master document to open</param>
        /// <param name="refPath">String into which the absolute path of the opened document is returned, local instance
        /// of the reference document</param>
        /// <param name="Refelmid">Unsigned long containing the element ID of the reference to be opened</param>
        /// <param name="openNonSelectedReferences">Boolean to open links with type ELEMID_UNSELECTED too or not</param>
        /// <param name="AllowReloadReferences">Boolean to allow the opened reference to be reloaded from the server copy or not</param>
        /// <param name="DoNotFetchReferences">Boolean Do not fetch any of the references, even those reference's sub references</param>
        /// <returns>Success: true is returned if the operation  completed successfully false otherwise</returns>
        public bool ReferenceOpen(string sMasterPath, ref string refPath, ulong Refelmid, bool openNonSelectedReferences, bool AllowReloadReferences, bool DoNotFetchReferences)
        {
            try
            {
                Integrator.I.ReferenceOpen(sMasterPath, ref refPath, Refelmid, openNonSelectedReferences ? 1 : 0, AllowReloadReferences ? 1 : 0, DoNotFetchReferences ? 1 : 0);
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        #endregion

        #region Manage Satellites(sidefiles, output files)
        /// <summary>
        /// AddSatelliteDocument
        /// </summary>
        /// <param name="sMasterODMAID">String containing the ODMAID of the user document that will own the satellite</param>
        /// <param name="sSatelliteODMAID">String containing the ODMAID of the satellite to be added</param>
        /// <returns>Returns true if the operation completed successfully, false otherwise.</returns>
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
        /// Calls the LockSatellites PW Integrator function 
        /// </summary>
        /// <param name="sMasterODMAID">String containing the ODMAID of the object owning satellites to lock</param>
        /// <returns>Success: CANCEL if cancelled by user, SUCCESS otherwise; Failure: NOT_CONNECTED, FAIL</returns>
        public FileDialogResult LockSatellites(string sMasterODMAID)
        {
            FileDialogResult result = FileDialogResult.Fail;
            try
            {
                result = Integrator.I.LockSatellites(sMasterODMAID);
                if (FileDialogResult.NotConnected == result && ServerConnectionLost != null)
                {
                    ServerConnectionLost(this, null);
                }
            }
            catch (Exception)
            {
            }
            return result;
        }

        /// <summary>
        /// Unlocks the satellites that are under ProjectWise control rooted at the specified master document. 
        /// </summary>
        /// <param name="sMasterODMAID">String containing the ODMAID of the object owning satellites to unlock</param>
        /// <param name="AcceptChanges">Indicates if the changes must be saved if there were any</param>
        /// <returns>Success: CANCEL if cancelled by user, SUCCESS otherwise; Failure: NOT_CONNECTED, FAIL</returns>
        public FileDialogResult UnlockSatellites(string sMasterODMAID, bool AcceptChanges)
        {
            FileDialogResult result = FileDialogResult.Fail;
            try
            {
                result = Integrator.I.UnlockSatellites(sMasterODMAID, AcceptChanges);
                if (FileDialogResult.NotConnected == result && ServerConnectionLost != null)
                {
                    ServerConnectionLost(this, null);
                }
            }
            catch (Exception)
            {
            }
            return result;
        }
        #endregion

        #region Utilities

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
        /// Returns the ProjectWise working directory
        /// </summary>
        /// <returns>On success, the absolute path of the ProjectWise working directory. On failure, empty string.</returns>
        public string GetWorkingDirectory()
        {
            string wspaceFolderPath = "";
            try
            {
                wspaceFolderPath = Integrator.I.GetWorkingDirectory();
                if (string.IsNullOrEmpty(wspaceFolderPath))
                {
                    wspaceFolderPath = "";
                }
                else
                {
                    wspaceFolderPath += "\\";
                    wspaceFolderPath = Path.GetFullPath(wspaceFolderPath);
                    if (wspaceFolderPath.EndsWith("\\"))
                        wspaceFolderPath = wspaceFolderPath.Remove(wspaceFolderPath.Length - 1);
                }
            }
            catch (Exception)
            {
            }
            return wspaceFolderPath;
        }

        /// <summary>
        /// Returns the document owner name for a document
        /// </summary>
        /// <param name="sDocumentODMAID">String containing the document's ODMAID</param>
        /// <returns>On success, the document owner name or empty string if none. On failure, empty string.</returns>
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

        /// <summary> 
        /// Adds an audit record to the audit table for the specified document  
        /// </summary>
        /// <param name="sDocumentODMAID">ODMAID of the document (String) to add record on</param>
        /// <param name="sRecord">String containing the record to add to the audit table. Must not be empty.</param>
        /// <returns>True on success, false on failures.</returns>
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
        /// Gets the ProjectWise login user name 
        /// </summary>
        /// <returns>On success, the ProjectWise login user name, On failure, empty string.</returns>
        public string GetUserName()
        {
            try
            {
                return Integrator.I.GetCurrentUserName();
            }
            catch (Exception)
            {
            }
            return "";
        }

        /// <summary> 
        /// Writes the specify message to the log file of the PW client 
        /// </summary>
        /// <param name="severity">Severity of the message</param>
        /// <param name="sMessage">String containing the message to log</param>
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

        /// <summary>
        /// Disables the progress bar for subsequent operations.
        /// </summary>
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
        /// Calls the ProjectWise properties dialog. 
        /// </summary>
        /// <param name="sDocumentPath">String containing the *local* path of the document to be shown</param>
        /// <returns>True if the operation was completed successfully, false otherwise</returns>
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
        /// Retreives a string setting using the specified component GUID within the current DataSource
        /// </summary>
        /// <param name="oCompGUID">GUID of the settings group</param>
        /// <param name="lSettingID">ODMA Setting ID within the settings group</param>
        /// <returns>On success, the string stored in the setting. On failure, empty string</returns>
        public string GetDataSourceStringAttribute(Guid oCompGUID, int lSettingID)
        {
            string sResult = "";
            try
            {
                sResult = Integrator.I.GetDataSourceStringAttribute(oCompGUID, lSettingID);
            }
            catch (Exception)
            {
            }
            return sResult;
        }
        #endregion

        #region Properties

        /// <summary>
        /// Retreives the client culture code
        /// </summary>
        public string CurrentWinCultureCode
        {
            get
            {
                return Integrator.I.CurrentWinCultureCode;
            }
        }

        /// <summary>
        /// Returns the parent directory of the ProjectWise install path
        /// </summary>
        public string PWInstallPath
        {
            get
            {
                string path = Integrator.I.ProjectWiseInstallPath;
                if (!string.IsNullOrEmpty(path))
                {
                    path = path.TrimEnd(new char[] { '\\' });
                    path = Directory.GetParent(path).FullName;
                }
                return path;
            }
        }

        /// <summary>
        /// Logs out from the PW session
        /// </summary>
        /// <param name="sMessage">Message to display to the user when logging out from ProjectWise (blank for default message)</param>
        /// <returns></returns>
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
        /// Returns whether the captive client is used
        /// </summary>
        public bool IsUseCaptive
        {
            get
            {
                return Integrator.I.IsUseCaptive();
            }
        }

        #endregion

        #region Projects/folder
        /// <summary>
        /// Allows a user to select a project.
        /// </summary>
        /// <param name="sFolderODMAID">[out] The ODMAID of the document manager folder corresponding to the top folder of the project, on success.</param>
        /// <param name="sExtraBtnText">Button Text of an optional button to display on the dialog; empty string to hide the button</param>
        /// <returns>Success: CANCEL if cancelled by user, SUCCESS otherwise; Failure: FAIL</returns>
        public FileDialogResult SelectFolder(ref string sFolderODMAID, string sExtraBtnText)
        {
            FileDialogResult result = FileDialogResult.Fail;

            try
            {
                result = Integrator.I.SelectFolderEx(sExtraBtnText, out sFolderODMAID);

                if (String.IsNullOrEmpty(sFolderODMAID))
                {
                    sFolderODMAID = "";
                }
            }
            catch (Exception)
            {
            }
            return result;
        }

        /// <summary> 
        /// Returns the path of a folder  
        /// </summary>
        /// <param name="sFolderODMAID">String containing the ODMA ID of the document server folder</param>
        /// <returns>The path of folder corresponding to the selected project on success, empty string otherwise.</returns>
        public string GetFolderPath(string sFolderODMAID)
        {
            string sResult = "";
            try
            {
                sResult = Integrator.I.GetFolderPath(sFolderODMAID);
                if (!string.IsNullOrEmpty(sResult))
                {
                    sResult = Path.GetFullPath(sResult);
                }
            }
            catch (Exception)
            {
                return sResult;
            }
            return sResult;
        }

        /// <summary> 
        /// Returns the moniker of a folder  
        /// </summary>
        /// <param name="sFolderODMAID">String containing the ODMA ID of the document server folder</param>
        /// <returns>The moniker for the folder, empty string if any error</returns>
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

        /// <summary> 
        /// Imports a local folder full of files into PW 
        /// </summary>
        /// <param name="sPWFolderPath">String containing the ODMA ID of the PW destination folder</param>
        /// <param name="sLocalFolderPath">String containing the absolute path of the folder to import</param>
        /// <returns>True if success, false if failure.</returns>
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

        #endregion

        #region Shared
        /// <summary>
        /// Returns the maximum filename length in the working directory
        /// </summary>
        /// <returns>On success, the filename length. On failure, 0.</returns>
        public long GetMaxFileName()
        {
            long maxFileName = 0;
            try
            {
                maxFileName = Integrator.I.GetMaxFileName();
            }
            catch (Exception)
            {
            }
            return maxFileName;
        }

        /// <summary>
        /// Opens a reference as a new document
        /// </summary>
        /// <param name="sMasterPath">String containing the absolute path of the master document that owns the reference</param>
        /// <param name="sLinkPath">String containing the absolute path of the link to open as a new document</param>
        /// <param name="LinkID">Unsigned long containing the reference ID of the reference de open as a new document</param>
        /// <param name="bReadOnly">True to open the link read only</param>
        /// <returns>Success: true is returned if the operation  completed successfully false otherwise</returns>
        public bool OpenLinkAsNewDocument(string sMasterPath, string sLinkPath, ulong LinkID, ref bool bReadOnly)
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
        /// Changes the type of the reference 
        /// </summary>
        /// <param name="sMasterPath">String containing the absolute path of the master document that owns the reference</param>
        /// <param name="uiLinkID">Unsigned long containing the ID of the reference which type to change</param>
        /// <param name="LinkType">The type of reference to change to</param>
        /// <returns>Success: true if the operation completed successfully false otherwise</returns>
        public bool SetLinkType(string sMasterPath, ulong uiLinkID, ReferenceType LinkType)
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

        /// <summary>
        /// Forces a call to return the reference information for all the active references on the given master document
        /// </summary>
        /// <param name="sMasterODMAID">String containing the ODMA ID of the master file</param>
        /// <returns>True if the cache has been successfully updated</returns>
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
        /// Given a ODMA ID of a Link, this method returns the local path of the link
        /// </summary>
        /// <param name="sLinkODMAID">String containing the ODMA ID of the link document</param>
        /// <returns>On success, the path of the link document. On failure, empty string</returns>
        public string InitLink(string sLinkODMAID)
        {
            string linkPath = "";
            try
            {
                Integrator.I.OpenReference(sLinkODMAID, out linkPath);
                if (string.IsNullOrEmpty(linkPath))
                {
                    linkPath = "";
                }
                else
                {
                    linkPath = linkPath.Replace("..", GetWorkingDirectory());
                }
            }
            catch (Exception)
            {
            }
            return linkPath;
        }

        /// <summary>
        /// Select and open one or multiple documents 
        /// </summary>
        /// <param name="bLocalOpen">Returns true if the user chose to open the document in local mode</param>
        /// <param name="sTitle">Title to give the dialog, "" gives default</param>
        /// <param name="sFilter">List of extensions to filter on, "" gives all</param>
        /// <returns>The path and name of the opened files. String.Empty on failures, or when user cancels.</returns>
        public string SelectAndOpenDocuments(ref bool bLocalOpen, string sTitle, string sFilter)
        {
            string sDocumentNames = "";
            try
            {
                Integrator.I.SelectAndOpenDocuments(out sDocumentNames, out bLocalOpen, sTitle, sFilter);
            }
            catch (Exception)
            {
            }
            return sDocumentNames;
        }

        /// <summary>
        /// Gets or sets the state of the ODMA-DMS switch
        /// </summary>
        public bool DMSOFF
        {
            get
            {
                return m_bDMSOFF;
            }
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
        /// Indicates that the "General" ODMA-DMS switch has been turned off.
        /// </summary>
        public bool GeneralDMSOFF
        {
            get
            {
                return m_bGeneralDMSOFF;
            }
        }

        /// <summary>
        /// Opens the ProjectWise Open Document Dialog to copy out document in working directory and returns the 
        /// local path and name to open that identify the document for later calls.
        /// </summary>
        /// <param name="sLocalPath">String containing the local path of a saved document to be passed, if any.
        /// 	Returns the path of the opened document.</param>
        /// <param name="bOpenLocal">Indicates if the document was (must be) opened in local mode</param>
        /// <param name="sDlgTitle">String containing the title of dialog box to display, may be empty</param>
        /// <param name="sFilter">String containing a list of file extensions to filter in to the dialog</param>
        /// <returns>True if the dialog was not cancelled and no error occurred</returns>
        public bool CopyOutFileDialog(ref string sLocalPath, ref bool bOpenLocal, string sDlgTitle, string sFilter)
        {
            string sReturnedDocumentPath = sLocalPath;

            bool bCancelled = false;

            try
            {
                Integrator.I.CopyOutDocumentDlg(out sReturnedDocumentPath, out bCancelled, sDlgTitle, sFilter, true);
            }
            catch (Exception)
            {
                return false;
            }

            if (sReturnedDocumentPath != null)
            {
                sLocalPath = sReturnedDocumentPath;
                return true;
            }
            else if (bCancelled)
            {
                return false;
            }

            bOpenLocal = true;
            return true; //user chose to open local but this document is not in PW -- client should open
        }

        /// <summary>
        /// Enables the document cache for document opens, disables it for selection of attachments
        /// </summary>
        /// <param name="bEnable">Boolean to turn the documents cache on or off</param>
        public void EnableDocumentCache(bool bEnable)
        {
            Integrator.I.SetDocumentInfo(ODMAConst.DOC_DUMMY_PARAM_DOC_ID, OdmaDocumentInfoTypes.ODM_DOCINFO_OPERATIONS,
                ODMAConst.DOC_ENTER_DOCUMENTOPEN_MODE + ODMAConst.DOC_SET_INFO_SEPARATOR +
                (bEnable ? ODMAConst.DOC_GENERAL_ON : ODMAConst.DOC_GENERAL_OFF));
        }

        /// <summary>
        /// Determines if the document is writeable for the user
        /// </summary>
        /// <param name="sDocODMAID">Document ODMA ID</param> 
        /// <returns>True if the document is writeable, false otherwise</returns>
        public bool FileCanBeCheckedOut(string sDocODMAID)
        {
            bool bWritable = false;
            try
            {
                bWritable = Integrator.I.IsDocumentWriteable(sDocODMAID);
            }
            catch (Exception)
            {
            }
            return bWritable;
        }

        /// <summary>
        /// Enable or disable open from disk button
        /// </summary>
        /// <param name="bEnable"></param>
        public void EnableOpenFromDiskBtn(bool bEnable)
        {
            Integrator.I.SetDocumentInfo(ODMAConst.DOC_DUMMY_PARAM_DOC_ID, OdmaDocumentInfoTypes.ODM_DOCINFO_OPERATIONS,
                ODMAConst.DOC_OPEN_DISABLE_OPEN_FROM_DISK_BTN + ODMAConst.DOC_SET_INFO_SEPARATOR +
                (bEnable ? ODMAConst.DOC_GENERAL_NO : ODMAConst.DOC_GENERAL_YES));
        }

        /// <summary> 
        /// Calls IsDocumentUpToDate
        /// </summary>
        /// <param name="sDocumentODMAID">String containing the ODMAID of the document </param>
        /// <returns>True if the document is current version, otherwise false.</returns>
        public bool IsDocumentUpToDate(string sDocumentODMAID)
        {
            bool bUpToDate = false;
            try
            {
                Integrator.I.IsDocumentUpToDate(sDocumentODMAID, out bUpToDate);
            }
            catch (Exception)
            {
            }
            return bUpToDate;
        }

        /// <summary>
        /// Displays the PW Open Document Dialog and, if successful, 
        /// returns the ODMA ID to identify the document for later calls.
        /// </summary>
        /// <param name="sDocumentODMAID">Out: The ODMA ID of the selected document. </param>
        /// <param name="bReadOnly">Out: The value of the ReadOnly Open check box. </param>
        /// <param name="bOpenLocal">Indicates if the document was (must be) opened in local mode</param>
        /// <param name="sDlgTitle">String containing the title of dialog box to display, may be empty</param>
        /// <param name="sFilter">String containing a list of file extensions to filter in to the dialog</param>
        /// <param name="lFlags">Unsigned integer containing combined option flags for the dialog</param>
        /// <returns>True if the dialog is closed with OK and no error occurred, false otherwise</returns>
        public bool SelectDocumentDlg(ref string sDocumentODMAID, ref bool bReadOnly, ref bool bOpenLocal, string sDlgTitle, string sFilter, uint lFlags)
        {
            bool bCancelled = false;
            try
            {
                Integrator.I.SelectDocumentDlgEx(out sDocumentODMAID, out bReadOnly, out bCancelled, sDlgTitle, sFilter, lFlags);
                if (null != sDocumentODMAID)
                {
                    return true;
                }
                else if (!bCancelled)
                {
                    bOpenLocal = true;  // disk mode
                    return true;
                }
            }
            catch (Exception)
            {
            }
            return false;
        }

        /// <summary>
        /// Determines if document is writable and not view-only open
        /// </summary>
        /// <param name="sDocumentODMAID">Document ODMA ID</param>
        /// <returns>true if document is writable and not view-only, false otherwise</returns> 
        public bool FileCanBeWritten(string sDocumentODMAID)
        {
            uint documentPermissions = 0;
            string documentStatus = "";
            try
            {
                Integrator.I.GetDocumentPermissions(sDocumentODMAID, out documentPermissions);
                uint SAVE_DOCUMENT = 10; // permission value
                if (SAVE_DOCUMENT == (documentPermissions & SAVE_DOCUMENT))
                {
                    Integrator.I.GetDocumentStatus(sDocumentODMAID, out documentStatus);
                    if ("OX" != documentStatus && "IF" != documentStatus) // check for read-only
                    {
                        return true;
                    }
                }
            }
            catch (Exception)
            {
            }
            return false;
        }

        /// <summary>
        /// Returns the string stored in the specified properties column of the PW project containing the specified file
        /// </summary>
        /// <param name="sLocalFilePath">Local file path within PW</param>
        /// <param name="PropertyGUID">Guid of the PW property set containing the property</param>
        /// <param name="lPropertyID">Integer identifying the property</param>
        /// <param name="bFindInRichProject"></param>
        /// <returns>On success, the string stored in the PW project column. On failure, returns empty string</returns>
        public string GetProjectStringProperty(string sLocalFilePath, Guid PropertyGUID, int lPropertyID, bool bFindInRichProject)
        {
            string sValue = "";
            try
            {
                Integrator.I.GetProjectStringPropertyByFilePath(
                    sLocalFilePath,
                    PropertyGUID,
                    lPropertyID,
                    bFindInRichProject,
                    out sValue);
            }
            catch (Exception)
            {
            }
            return sValue;
        }

        /// <summary>
        /// Stores the specified string into the specified properties column of the PW project containing the specified file.
        /// </summary>
        /// <param name="sLocalFilePath">Local file path within PW</param>
        /// <param name="PropertyGUID">GUID of the PW property set containing the property</param>
        /// <param name="lPropertyID">Integer identifying the property</param>
        /// <param name="sValue">String containing the property value to store</param>
        /// <param name="bSetForRichProject">Flag to indicate setting property for the user project or the env/workspace project</param>
        /// <returns>True if property set successfully, false otherwise</returns>
        public bool SetProjectStringProperty(string sLocalFilePath, Guid PropertyGUID, int lPropertyID, string sValue, bool bSetForRichProject)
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
        /// Notifies the Integrator that message processing should end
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

        /// <summary>
        /// Sets the application key.
        /// </summary>
        ///<param name="sApplicationName">String containing name of the program whose key name is to be used/created by PW dll to store session info</param> 
        /// <returns>bool indicating the result of the operation</returns>
        public bool SetApplicationKey(string sApplicationName)
        {
            try
            {
                Integrator.I.ApplicationKey = sApplicationName;
            }
            catch (Exception)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Disables switching to different data source in relogin dialog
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
        /// Retreives the ProjecWise's registry key
        /// </summary>
        public string PWRegistryKey
        {
            get
            {
                try
                {
                    if (string.IsNullOrEmpty(m_sPWRegistryKey))
                    {
                        m_sPWRegistryKey = Integrator.I.ProjectWiseRegistryKeyPath;
                    }
                }
                catch (Exception)
                {
                }
                return m_sPWRegistryKey;
            }
        }

        /// <summary>
        /// Records the user's selection of a feature command
        /// </summary>
        /// <param name="sFeatureCommandID">GUID - unique identifier of this client and function</param>
        /// <param name="sLocalFilePath">String containing an optional absolute path of a document involved in the command</param>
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
        #endregion

        /// <summary>
        /// Private listener for the doc open events
        /// </summary>
        private class PWDocumentOpenListener : _DDEServerEvents2, IwpsWOdm_DDEServerEvents2, IwpsWOdm_DDEServerEvents
        {
            internal delegate void DDEOpenEventHandler(object sender, OpenEventArgs e);
            internal event DDEOpenEventHandler DDEOpenEvent;

            /// <summary>
            /// Notified by a call from ODMA/E that the open document event has fired
            /// </summary>
            /// <param name="sOdmaID">String containing the ODMA ID of the document to open</param>
            public virtual void OnDDEOpenDocument(string sOdmaID)
            {
                DDEOpenEvent(this, new OpenEventArgs(sOdmaID));
            }

            /// <summary>
            /// Notified by a call from ODMA/E that the open document event has fired
            /// </summary>
            /// <param name="sOdmaID">String containing the ODMA ID of the document to open</param>
            /// <param name="readOnly">Integer indicating if the document is read only or not</param>
            public virtual void OnDDEOpenDocument2(string sOdmaID, int readOnly)
            {
                DDEOpenEvent(this, new OpenEventArgs(sOdmaID, (readOnly != 0)));
            }
        }

        /// <summary>
        /// Private listener for the reference change events
        /// </summary>
        private class ReferncesChangeListener : IwpsWOdm_ReferencePollingSinkModified
        {
            internal delegate void ReferenceChangedEventHandler(object sender, string sMasterOdmaID, List<string> sUpdatedRefsList);
            internal event ReferenceChangedEventHandler ReferenceChanged;

            private string m_sMasterPath;

            /// <summary>
            /// Constructor with a String containing the path of the master document
            /// </summary>
            /// <param name="sMasterPath">String containing the master document's
            /// 	local path</param>
            public ReferncesChangeListener(string sMasterPath)
            {
                m_sMasterPath = sMasterPath;
            }

            /// <summary>
            /// Notified by a call from ODMA/E that references have changed
            /// </summary>
            /// <param name="referenceODMAIDs">Pointer to the ODMA IDs of the references that changed</param>
            /// <param name="referenceCount">Integer containing the number of references that changed</param>
            [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.Synchronized)]
            public void Changed(IntPtr referenceODMAIDs, int referenceCount)
            {
                IntPtr[] pStrs = new IntPtr[referenceCount];

                Marshal.Copy(referenceODMAIDs, pStrs, 0, referenceCount);

                List<string> refOdmaIdsChanged = new List<string>(0);
                for (int i = 0; i < referenceCount; i++)
                {
                    refOdmaIdsChanged.Add(Marshal.PtrToStringAnsi(pStrs[i]));
                }
                ReferenceChanged(this, m_sMasterPath, refOdmaIdsChanged);
            }

            /// <summary>
            /// Notified by PW that changes should be ignored
            /// </summary>
            /// <param name="IgnoreChanges">Ignore flag</param>
            public void IgnoreChanges(int IgnoreChanges)
            {
            }
        }

        /// <summary>
        /// Class used for returning the OdmaID of the opened document and the read only flag
        /// </summary>
        public class OpenEventArgs : EventArgs
        {
            /// <summary>
            /// String containing the ODMA ID of the opened document
            /// </summary>
            public string OdmaID;
            /// <summary>
            /// Boolean containing the read only value that ODMA/E sent as of a PW document
            /// </summary>
            public bool? ReadOnly;

            /// <summary>
            /// Constructs the event args
            /// </summary>
            /// <param name="sOdmaID">String containing the opened document's ODMA ID</param>
            public OpenEventArgs(string sOdmaID)
            {
                OdmaID = sOdmaID;
            }

            /// <summary>
            /// Constructs the event args
            /// </summary>
            /// <param name="sOdmaID">String containing the opened document's ODMA ID</param>
            /// <param name="readOnly">Boolean containing the read only value that ODMA/E
            /// sent as of a PW document</param>
            public OpenEventArgs(string sOdmaID, bool? readOnly)
            {
                OdmaID = sOdmaID;
                ReadOnly = readOnly;
            }
        }

        /// <summary>
        /// Class used to keep track of reference info; odma ID is lazy loaded
        /// </summary>
        public class ReferenceInformation
        {
            public Guid documentGuid;
            private string m_ODMAID;
            public ulong ElementID;
            public ulong Type;

            public string DocumentODMAID
            {
                get
                {
                    if (string.IsNullOrEmpty(m_ODMAID))
                    {
                        m_ODMAID = Integrator.I.GetODMAIdByGUID(
                            documentGuid);
                    }
                    return m_ODMAID;
                }
            }
        }
    }
}
