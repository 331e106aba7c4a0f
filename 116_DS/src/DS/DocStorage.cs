/*
 * Keeps the single in-memory table of DsDocument objects for the host application and routes every
 * open, save, print, link and folder operation to a document server through PWProvider. The
 * private singleton constructor builds the provider, loads configuration and culture, and calls
 * Initialize, which hooks the provider events; Uninitialize reverses that, and a one-shot timer
 * runs both to restart the storage. Before most server operations IsConnected logs in and maps a
 * DOS drive letter onto the provider's working directory, and GetAppPath and GetWorkDirPath
 * translate paths between that letter and the real directory. Dialog helpers parse host filter
 * strings and loop until the user picks an acceptable file, then register the result through
 * CreateDSDocument, which numbers documents and relays their workshared-file events.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using PWIntegratorNet;
using System.Windows.Forms;
using System.Text.RegularExpressions;
using System.Runtime.InteropServices;
using System.IO;
using System.Globalization;
using System.Reflection;
using System.Threading;
using System.Diagnostics;


namespace DS
{
    /// <summary>
    /// Revit Document Storage class.
    /// Realize storage for all in-memory documents
    /// </summary>
    public class DocStorage
    {
        #region Win API Declaring
        /// <summary>
        /// Flag values for DefineDosDevice in MapWorkDir: zero adds a drive definition,
        /// DDD_REMOVE_DEFINITION removes one.
        /// </summary>
        const uint DDD_REMOVE_DEFINITION = 0x00000002;
        const uint DDD_ADD_DEFINITION = 0;
        /// <summary>
        /// Define Dos Device
        /// </summary>
        /// <param name="dwFlags"></param>
        /// <param name="lpDeviceName"></param>
        /// <param name="lpTargetPath"></param>
        /// <returns></returns>
        [DllImport("kernel32.dll")]
        static extern bool DefineDosDevice(uint dwFlags /* 0 to add, DDD_REMOVE_DEFINITION to del */,
                            string lpDeviceName, string lpTargetPath);
        /// <summary>
        /// QueryDosDevice writes the current target of a device name such as a drive letter into
        /// lpTargetPath and returns the number of characters stored, or zero on failure;
        /// MapWorkDir, IsPWFile and PrepareFileForOpening use it to inspect an existing mapping and
        /// treat zero as no usable mapping.
        /// </summary>
        [DllImport("kernel32.dll")]

        static extern int QueryDosDevice(string lpDeviceName, StringBuilder lpTargetPath, int lSize);

        const long REINIT_DELAY_TICKS = 1000; //1000 ms of delay
        const int HH_DISPLAY_TOPIC = 0;
        /// <summary>
        /// Starts with a backslash because ShowHelp appends it directly to PWInstallPath.
        /// </summary>
        const string HelpFileName = "\\help\\PWExplorer.chm";
        /// <summary>
        /// Simple-name prefix that CurrentDomain_AssemblyResolve matches, and also the base of the
        /// DLL file name it loads.
        /// </summary>
        const string integratorInteropName = "pwintegrator.Interop";
        /// <summary>
        /// Native HTML Help entry point; ShowHelp calls it with HH_DISPLAY_TOPIC to open a single
        /// topic of the help file, owned by ApplicationHwnd.
        /// </summary>
        [DllImport("hhctrl.ocx", EntryPoint = "HtmlHelpW", CharSet = CharSet.Unicode)]
        static extern int HtmlHelp(
           IntPtr caller, // Caller handle
           string file, // Help File
           UInt32 command, // Command
           string topicname // Help topic/or topic name
         );

        #endregion

        #region Delegates

        /// <summary>
        /// Signature of OpenDocFromPWEvent, raised once a DDE open request has been turned into a
        /// registered DsDocument.
        /// </summary>
        public delegate void OpenDocFromPWEventHandler(object sender, DsDocument oDoc);

        /// <summary>
        /// Carries the master document (null when it is not tracked), whether the server raised the
        /// change, the local paths of the updated references, and the master's local copy if one
        /// exists.
        /// </summary>
        public delegate void ReferencesChangedEventHandler(DsDocument oChangedDoc, bool bCalledByServer,
            List<string> sUpdatedRefsPath, DsDocument oLocalCopyDoc);

        /// <summary>
        /// The second document is the local copy found by GetLocalCopyDoc, or null when no local
        /// copy refers to the changed document.
        /// </summary>
        public delegate void WorksharedFileChangedEventHandler(DsDocument oChangedDoc, DsDocument oLocalCopyDoc);

        /// <summary>
        /// Same pair of documents as WorksharedFileChanged plus the lock state reported by the
        /// document.
        /// </summary>
        public delegate void WorksharedFileLockedEventHandler(DsDocument oChangedDoc, DsDocument oLocalCopyDoc, bool bIsLocked);

        #endregion

        #region Events

        /// <summary>
        /// Relayed from each DsDocument through Document_WorksharedFileChanged; the local copy is
        /// looked up at the moment the event is raised.
        /// </summary>
        public event WorksharedFileChangedEventHandler WorksharedFileChanged;

        public event WorksharedFileLockedEventHandler WorksharedFileLocked;

        /// <summary>
        /// Raised only from Provider_ReferenceChanged, and the path translation there is skipped
        /// entirely when nothing is subscribed.
        /// </summary>
        public event ReferencesChangedEventHandler ReferencesChanged;

        /// <summary>
        /// Timer callback that restarts the whole storage on a thread-pool thread;
        /// Provider_DDEOpenEvent arms the timer when the user declines to enable integration.
        /// </summary>
        void ReinitEventProcessor(object stateInfo)
        {
            
            // Disarms the timer so it stays idle until Provider_DDEOpenEvent arms it again.
            m_oReinitTimer.Change(Timeout.Infinite, Timeout.Infinite);
            // Uninitialize must run before Initialize: it removes the provider event handlers, so
            // Initialize adds them back once rather than twice, and it resets all cached
            // connection state.
            Uninitialize();
            Initialize();
        }
        #endregion

        /// <summary>
        /// Maps a lower-case dotted extension to the localized description used in a single-type
        /// filter; only GetOpenDialogFilterByPath reads it, so an extension missing here makes
        /// SelectLinkToReplace return Cancel.
        /// </summary>
        private Hashtable m_htFileExtensions = new Hashtable() {   
            { ".rvt", LocalizedStrings.RVTExt},{ ".dwg", LocalizedStrings.DWGExt},
            { ".dxf", LocalizedStrings.DXFExt},{ ".dgn", LocalizedStrings.DGNExt},
            { ".sat", LocalizedStrings.SATExt},{ ".skp", LocalizedStrings.SKPExt},
            { ".dwf", LocalizedStrings.DWFExt},{ ".dwfx", LocalizedStrings.DWFxExt},
            { ".bmp", LocalizedStrings.BitmapFilesExt},{ ".jpg", LocalizedStrings.JPGExt},
            { ".jpeg", LocalizedStrings.JPEGExt},{ ".png", LocalizedStrings.PNGExt},
            { ".tif", LocalizedStrings.TIFFExt}, { ".ifc", LocalizedStrings.IFCDescr },
            { ".ifczip", LocalizedStrings.IFCZipDescr }, { ".ifcxml", LocalizedStrings.IFCXMLDescr }
        };


        #region fields

        /// <summary>
        /// Cached provider working directory; filled lazily by WorkingDirectory and cleared by
        /// Initialize, Uninitialize and a failed InitWorkDirMapping.
        /// </summary>
        String m_sWorkDirPath = "";
        /// <summary>
        /// Cached drive letter resolved by MappedDriveLetter; IsPWFile and PrepareFileForOpening
        /// read this field directly, so their result depends on whether the letter has been
        /// resolved yet.
        /// </summary>
        string m_sMappedDriveLetter = "";

        /// <summary>
        /// All tracked documents keyed by their long DocID; CreateDSDocument is the only place that
        /// adds entries.
        /// </summary>
        Hashtable m_htDocuments;
        /// <summary>
        /// Last DocID handed out; Initialize and Uninitialize reset it to zero, so IDs start again
        /// at 1 after a reinit.
        /// </summary>
        long m_lDocCounter;
        internal PWProvider m_pProvider;
        /// <summary>
        /// True once a login and the drive mapping have both succeeded; cleared on connection loss,
        /// Initialize and Uninitialize.
        /// </summary>
        bool m_bIsConnected;
        /// <summary>
        /// True after a successful Login or DDE open; Login will not log in again while it is set,
        /// and Logout skips the provider when it is clear.
        /// </summary>
        bool m_loginWasPerformed;
        CultureInfo m_cultureInfo;
        /// <summary>
        /// The handler delegates are built once in the constructor so Initialize and Uninitialize
        /// add and remove the very same instances.
        /// </summary>
        PWProvider.DDEOpenEventHandler m_DDEOpenDelegate;
        PWProvider.ReferenceChangedEventHandler m_ReferenceChangedDelegate;
        PWProvider.ConnectionLostEventHandler m_ServerConnectionLostDelegate;
        /// <summary>
        /// One-shot timer that drives ReinitEventProcessor.
        /// </summary>
        System.Threading.Timer m_oReinitTimer;
        System.Threading.TimerCallback m_oReinitTimerDelegate;

        #endregion

        /// <summary>
        /// Constructor made private to implement singleton
        /// </summary>
        private DocStorage()
        {
            

            // The resolve handler is attached only while the constructor runs, so assemblies
            // needed while the provider is created and configured can be located; it is detached
            // at the end whether or not construction succeeded.
            ResolveEventHandler handler = new ResolveEventHandler(CurrentDomain_AssemblyResolve);
            AppDomain.CurrentDomain.ReflectionOnlyAssemblyResolve += handler;
            AppDomain.CurrentDomain.AssemblyResolve += handler;

            try
            {
                // Created first inside the try so Initialize can clear it.
                m_htDocuments = new Hashtable();

                //DDE initialization 
                m_pProvider = new PWProvider("PW Revit", ApplicationHwnd);
                m_DDEOpenDelegate = new PWProvider.DDEOpenEventHandler(this.Provider_DDEOpenEvent);
                m_ReferenceChangedDelegate = new PWProvider.ReferenceChangedEventHandler(this.Provider_ReferenceChanged);
                m_ServerConnectionLostDelegate = new PWProvider.ConnectionLostEventHandler(this.Provider_ServerConnectionLost);


                m_oReinitTimerDelegate = new System.Threading.TimerCallback(this.ReinitEventProcessor);
                // Due time and period are both Timeout.Infinite, so the timer never fires until
                // Change arms it.
                m_oReinitTimer = new System.Threading.Timer(m_oReinitTimerDelegate,null,Timeout.Infinite, Timeout.Infinite);

                Configuration.Load();

                // The provider's current Windows culture code selects the culture for every
                // localized string shown from then on.
                m_cultureInfo = new CultureInfo(m_pProvider.CurrentWinCultureCode);
                LocalizedStrings.Culture = m_cultureInfo;

                //init the rest of provider variables
                if (!Initialize())
                    throw new System.ApplicationException("Unable to intialize document storage");

            }
            catch (Exception oEx)
            {
                // Failures, including a false Initialize, are only traced; the instance is still
                // created and returned by Instance.
                System.Diagnostics.Trace.WriteLine("Document storage initialization failed:" + oEx.Message.ToString() + " " + oEx.StackTrace.ToString());
            }

            AppDomain.CurrentDomain.ReflectionOnlyAssemblyResolve -= handler;
            AppDomain.CurrentDomain.AssemblyResolve -= handler;


        }      
        /// <summary>
        /// Initialize document storage
        /// </summary>
        /// <returns></returns>
        public bool Initialize()
        {


            // When the provider cannot initialize, no handlers are attached and the cached state
            // is left as it was.
            if (!m_pProvider.Initialize())
                return false;
                                  
            // Handlers are attached only after the provider has initialized; Uninitialize detaches
            // the same three.
            m_pProvider.OpenFromPWEEvent += m_DDEOpenDelegate;
            m_pProvider.ReferenceChanged += m_ReferenceChangedDelegate;
            m_pProvider.ServerConnectionLost += m_ServerConnectionLostDelegate;


            /* set switch to no in content server drop down here */
            m_pProvider.DisableDSSwitchOnRelogin = true;

            // Resets every cached connection value, so the next IsConnected performs a fresh login
            // and mapping and document IDs start again at 1.
            m_htDocuments.Clear();
            m_sWorkDirPath = "";
            m_lDocCounter = 0;
            m_bIsConnected = false;
            m_loginWasPerformed = false;
            m_sMappedDriveLetter = "";
            return true;
        }

        /// <summary>
        /// Deinitializes document storage
        /// </summary>
        /// <returns></returns>
        public bool Uninitialize()
        {
            // Nothing below changes this, so callers always receive true.
            bool bRetval = true;

            m_pProvider.OpenFromPWEEvent -= m_DDEOpenDelegate;
            m_pProvider.ReferenceChanged -= m_ReferenceChangedDelegate;
            m_pProvider.ServerConnectionLost -= m_ServerConnectionLostDelegate;



            // The drive mapping exists only while connected. It is removed only when no process
            // named revit other than this one is running; otherwise it is left in place.
            if (m_bIsConnected)
            {//unmap drive
                bool bOtherRevitInstanceFound = false;
                // Process names are lower-cased before comparison, so the check ignores case, and
                // the loop stops at the first other match.
                foreach (Process process in Process.GetProcesses())
                    if (process.ProcessName.ToLower() == "revit" && process.Id != Process.GetCurrentProcess().Id)
                    {
                        bOtherRevitInstanceFound = true;
                        break;
                    }
                if (!bOtherRevitInstanceFound)
                    MapWorkDir(false);
            }

            // Teardown order: stop answering DDE requests, check in open remote documents through
            // CloseAll while still logged in, then log out and shut the provider down.
            m_pProvider.StopDDEServer();
            m_pProvider.DisableDSSwitchOnRelogin = false;
            CloseAll();
            m_pProvider.Logout("");
            m_pProvider.Uninitialize();
 
            // Same resets as Initialize, so the storage can be initialized again afterwards.
            m_sWorkDirPath = "";
            m_lDocCounter = 0;
            m_bIsConnected = false;
            m_loginWasPerformed = false;
            m_sMappedDriveLetter = "";
            m_htDocuments.Clear();

            return bRetval;
        }


        /// <summary>
        /// Translates a server reference-change notice into local terms: each reference ODMAID
        /// becomes a local path, and the master path is matched against the work-directory paths of
        /// tracked documents.
        /// </summary>
        private void Provider_ReferenceChanged(object sender, string sMasterPath,
            System.Collections.Generic.List<string> sUpdatedRefsList)
        {
            if (ReferencesChanged != null)
            {
                List<string> sUpdatedReferences = new List<string>(0);
                foreach (string sReferencePath in sUpdatedRefsList)
                {
                    // References that resolve to no local path are dropped; for example three
                    // updated references of which one cannot be resolved give a list of two.
                    string sPath = m_pProvider.ODMAIDToLocalPath(sReferencePath);
                    if(!String.IsNullOrEmpty(sPath))
                      sUpdatedReferences.Add(sPath);
                }
                // sMasterPath is compared with WorkDirFilePath ignoring case; an untracked master
                // yields null and the event is still raised with a null document and no local
                // copy.
                DsDocument oMasterDoc = GetDocumentByWorkDir(sMasterPath);
                DsDocument oLocalDoc = null;
                if (oMasterDoc != null)
                    oLocalDoc = GetLocalCopyDoc(oMasterDoc);

                // bCalledByServer is always true on this path.
                ReferencesChanged(oMasterDoc, true, sUpdatedReferences, oLocalDoc);
            }
        }





        public event OpenDocFromPWEventHandler OpenDocFromPWEvent;

        public event EventHandler ValidateRibbonStateEvent;

        /// <summary>
        /// Raises ValidateRibbonStateEvent with this storage as sender and null arguments; at least
        /// one handler must be attached before this is called.
        /// </summary>
        public void ValidateRibbonState()
        {
            ValidateRibbonStateEvent(this, null);
        }

        /// <summary>
        /// Keeps asking the provider to check out or copy out odmaid until it returns a path or the
        /// user answers Cancel in the retry box. The provider call always runs silently and may
        /// change bIsReadOnly and bCancelled. An empty string is returned when the user gives up.
        /// </summary>
        public string OpenDocumentReadWriteWithRetry(string odmaid, ref bool bIsReadOnly, bool bSilent,
            ref bool bCancelled, bool forceWriteOpen)
        {
            string strFileForOpen = "";
            string failureMessage;

            // The message is chosen from the read-only flag as passed in, before the provider may
            // change it.
            if (bIsReadOnly)
                failureMessage = LocalizedStrings.CannotCopyOutDocumentWithRetry;
            else
                failureMessage = LocalizedStrings.CannotCheckOutDocumentWithRetry;
            do
            {

                strFileForOpen = m_pProvider.OpenDocumentReadWrite(odmaid, ref bIsReadOnly,
                    true, ref bCancelled, forceWriteOpen);
                // A non-empty path ends the loop through the while condition; an empty one shows
                // the retry prompt, and any answer other than Retry breaks out with the empty
                // path.
                if (strFileForOpen == "" &&
                    DialogResult.Retry != MessageBox.Show(Instance.AppWindow, failureMessage,
                    LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.RetryCancel,
                        MessageBoxIcon.Question))
                    break;

            } while (strFileForOpen == "");

            return strFileForOpen;
        }

        /// <summary>
        /// Handles an open request arriving over DDE. If integration is off the user is asked to
        /// enable it; a refusal still opens the document through the provider, closes it again and
        /// schedules a full restart. Otherwise the storage connects, works out the read-only state
        /// and hands a new DsDocument to OpenDocFromPWEvent.
        /// </summary>
        private void Provider_DDEOpenEvent(object sender, PWIntegratorNet.PWProvider.OpenEventArgs e)
        {
            bool bIsReadOnly = false;
            bool bCancelled = false;
            string strFileForOpen = "";

#region show question to enable integration if needed
            if (!IntegrationEnabled)
            {
                if (System.Windows.Forms.DialogResult.No ==
                    MessageBox.Show(Instance.AppWindow, LocalizedStrings.IntegrationDisabledQuestion,
                LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.YesNo, MessageBoxIcon.Question))
                {//duplicated code for integration disabled path so can't factorize

                    // e.ReadOnly is nullable: false means an explicit write request, null means
                    // write only when the document is already out to this user, true means a
                    // read-only open.
                    if (e.ReadOnly == false ||
                        (e.ReadOnly == null && m_pProvider.IsOutToMe(e.OdmaID)))
                    {//checkout for update case
                        strFileForOpen = OpenDocumentReadWriteWithRetry(e.OdmaID, ref bIsReadOnly, true, ref bCancelled, true);

                    }
                    else
                    {//just open case
                        strFileForOpen = m_pProvider.OpenDocumentReadonly(e.OdmaID, false);
                    }
            
                    // Only a document that was actually opened is closed again.
                    if (!String.IsNullOrEmpty(strFileForOpen))
                        m_pProvider.CloseDocument(m_pProvider.ODMAIDToLocalPath(e.OdmaID));

                    // Arms the one-shot timer for REINIT_DELAY_TICKS milliseconds, so the restart
                    // runs on a timer thread after this handler has returned.
                    m_oReinitTimer.Change(REINIT_DELAY_TICKS, Timeout.Infinite);

                    return;
                }

                // Accepting switches integration on in the provider before the connection step
                // below.
                IntegrationEnabled = true;
            }//if(!IntegrationEnabled)
#endregion

            if (!m_bIsConnected)
            {
                // Unlike IsConnected, this path calls InitWorkDirMapping directly without calling
                // Login.
                m_bIsConnected = InitWorkDirMapping();

                if (!m_bIsConnected)
                {
                    // Without a drive mapping the request is served the same way as the refusal
                    // path above, then the document is closed and the provider logged out.
                    if (e.ReadOnly == false ||
                        (e.ReadOnly == null && m_pProvider.IsOutToMe(e.OdmaID)))
                    {//checkout for update case

                        strFileForOpen = OpenDocumentReadWriteWithRetry(e.OdmaID, ref bIsReadOnly, true, ref bCancelled, true);
                    }
                    else
                    {//just open case
                        m_pProvider.OpenDocumentReadonly(e.OdmaID, false);
                    }
                    // Closing here depends on the cancel flag rather than on whether a path came
                    // back.
                    if (!bCancelled)
                        m_pProvider.CloseDocument(m_pProvider.ODMAIDToLocalPath(e.OdmaID));

                    m_pProvider.Logout("");

                    return;
                }
            }

            // Records the session as logged in so a later Logout ends it.
            m_loginWasPerformed = true;

            // Without an explicit request the document opens writable only if it is already out to
            // this user.
            if (e.ReadOnly == null)
                bIsReadOnly = !m_pProvider.IsOutToMe(e.OdmaID);
            else
                bIsReadOnly = (bool)e.ReadOnly;

            strFileForOpen = m_pProvider.ODMAIDToLocalPath(e.OdmaID);


            // An ODMAID with no local path produces neither a document nor an event.
            if (String.IsNullOrEmpty(strFileForOpen))
                return;

            

            // The type comes from the lower-cased extension; for example a path ending in .DWG
            // gives CADLink and an unlisted extension gives Unknown.
            DsDocument oLoadDoc = CreateDSDocument(GetTypeByExtension(Path.GetExtension(strFileForOpen).ToLower()));
            
            oLoadDoc.WorkDirFilePath = strFileForOpen;
            oLoadDoc.DocumentODMAID = e.OdmaID;
            oLoadDoc.IsReadOnly = bIsReadOnly;
            oLoadDoc.IsRemote = true;

            // Raised without a null check, so a handler must be attached before DDE requests
            // arrive.
            OpenDocFromPWEvent(this, oLoadDoc);

        }
        #region Construction/Access
        /// <summary>
        /// Instance field to handle all dialogs parents
        /// </summary>
        IWin32Window m_AppWindow;
        /// <summary>
        /// Owner window for every message box shown here; its Handle is also passed to the provider
        /// at login, so it must be set before the first IsConnected.
        /// </summary>
        public IWin32Window AppWindow
        {
            get { return m_AppWindow; }
            set {   
                m_AppWindow = value; 
            }
        }
        /// <summary>
        /// Culture chosen at construction from the provider's Windows culture code.
        /// </summary>
        public CultureInfo PWCulture
        {
            get { return m_cultureInfo; }
        }

        /// <summary>
        /// Flag that indicates that plug-in works integrated with PW
        /// </summary>
        public bool IntegrationEnabled
        {
            // Integration is the inverse of the provider's DMSOFF flag; the setter writes straight
            // through to the provider.
            get { return !m_pProvider.DMSOFF; }
            set {
                m_pProvider.DMSOFF = !value; }
        }

        public bool GeneralDMSOFF
        {
            get { return m_pProvider.GeneralDMSOFF; }
        }

        /// <summary>
        /// Return count of opened in memory documents
        /// </summary>
        public int DocumentCount
        {
            get
            {
                return m_htDocuments.Count;
            }
        }

        /// <summary>
        /// Delete document from in-memory list
        /// </summary>
        /// <param name="oDoc"></param>
        public void DeleteDocument(DsDocument oDoc)
        {
            // Removes the entry from the table only; the document is expected to be disposed
            // already and a warning is logged otherwise. An untracked document is ignored.
            if(!oDoc.Disposed)
                Logger.WriteWarning("Not disposed document removed from storage");
            if (m_htDocuments.Contains(oDoc.DocID))
                m_htDocuments.Remove(oDoc.DocID);
        }

        /// <summary>
        /// Delete document from server
        /// </summary>
        /// <param name="oDoc"></param>
        public void DeleteDocumentFromServer(DsDocument oDoc)
        {
            // Only tracked documents are deleted. Permission documents go first, each through this
            // same method, so those that are tracked are deleted from the server and dropped from
            // the table before their owner.
            if (m_htDocuments.Contains(oDoc.DocID))
            {
                foreach (DsDocument oPermDoc in oDoc.PermissionDocs)
                    DeleteDocumentFromServer(oPermDoc);

                oDoc.PermissionDocs.Clear();
                oDoc.DeleteFromServer();
                m_htDocuments.Remove(oDoc.DocID);
            }
        }

        /// <summary>
        /// Close document from memory, check in it first, if needed
        /// </summary>
        /// <param name="oAppID"></param>
        public void CloseDocument(IntPtr oAppID)
        {
            // Lookup by host ID; new documents carry IntPtr.Zero until the host ID is assigned, so
            // passing IntPtr.Zero can match any of those. An unknown ID does nothing.
            DsDocument oDoc = GetDocumentByAppID(oAppID);
            if (oDoc != null)
            {
                    oDoc.Close();
            }
        }

        /// <summary>
        /// Prefix test that ignores case; reading MappedDriveLetter may query the provider or the
        /// configuration the first time.
        /// </summary>
        public bool IsPathStartsWithMapppedDrive(string sPath)
        {
            return sPath.ToLower().StartsWith(MappedDriveLetter.ToLower());
        }

        public bool IsDocumentExists(string sLocalPath)
        {
            return m_pProvider.IsDocumentExists(sLocalPath);
        }

        /// <summary>
        /// Resolves the letter from the data-source attribute, falling back to Configuration when
        /// that is empty. The result stays cached until Initialize or Uninitialize clears it; an
        /// empty result is looked up again on every read.
        /// </summary>
        string MappedDriveLetter
        {
            get
            {
                if (m_sMappedDriveLetter == "")
                    m_sMappedDriveLetter = m_pProvider.GetDataSourceStringAttribute(DS.PWRevitConst.PWRevitGUID, (uint)PWIntegratorNet.PWProvider.Attributes.MyNetPlace);

                if (m_sMappedDriveLetter == "")
                {
                    Logger.WriteTrace("Mapping letter is not specified in database");
                    m_sMappedDriveLetter = Configuration.MappedDriveLetter;
                    Logger.WriteTrace("Using mapping letter:" + m_sMappedDriveLetter);
                }

                return m_sMappedDriveLetter;
            }
        }

        /// <summary>
        /// Get working directory path
        /// </summary>
        string WorkingDirectory
        {
            get
            {
                // A value is cached only when the provider returns a non-empty directory, so an
                // empty answer is retried on the next read.
                if (m_sWorkDirPath == "")
                {
                    string sWorkingDirectory = "";
                            
                        sWorkingDirectory = m_pProvider.GetWorkingDirectory();
                        Debug.WriteLine("Work dir is:" + sWorkingDirectory);

                    if (sWorkingDirectory != "")
                        m_sWorkDirPath = sWorkingDirectory;

                }

                return m_sWorkDirPath;
            }
        }
        /// <summary>
        /// Static access to DocStorage instance
        /// </summary>
        public static DocStorage Instance
        {
            // Creates the singleton on first access. If construction throws, the exception is
            // swallowed, null is returned, and the next access tries again.
            get
            {
                try
                {
                    if (m_oInstance == null)
                        m_oInstance = new DocStorage();
                }
                catch (Exception)
                {
                }

                return m_oInstance;
            }
        }

        /// <summary>
        /// Static nanaged handle of revit window
        /// used for DDE server creation, document closing etc.
        /// </summary>
        public static IntPtr ApplicationHwnd = IntPtr.Zero;

        /// <summary>
        /// Instance field to store singleton
        /// </summary>
        private static DocStorage m_oInstance = null;

        #endregion
        /// <summary>
        /// Close all documents
        /// </summary>
        public void CloseAll()
        {
            // Iterates a copy of the values so the loop is unaffected if the table changes during
            // check-in or disposal. Only writable remote documents are handled, and permission
            // documents are skipped.
            foreach (DsDocument oDoc in new ArrayList(m_htDocuments.Values))
            {
                if (!oDoc.IsReadOnly && oDoc.IsRemote)
                {
                    if (oDoc.DocType != DocType.Permission)
                    {
                        if (DocType.CentralFile == oDoc.DocType)
                        {
                            // Central files are not checked in here; the calling thread waits in
                            // 500 ms steps, with no timeout, until something else disposes the
                            // document.
                            while (!oDoc.Disposed)
                                Thread.CurrentThread.Join(500);
                        }
                        else
                        {
                            // Every other writable remote document is checked in; a failure is
                            // reported for that document and the loop continues.
                            ErrStatus Status = oDoc.CheckIn(false, false, true, false);
                            if (ErrStatus.OK != Status)
                            {
                                MessageBox.Show(Instance.AppWindow, string.Format(LocalizedStrings.CheckinError, oDoc.AppFilePath),
                                        LocalizedStrings.GeneralDlgTitle);
                            }                            
                        }                                           
                    }                                    
                }
            }

            // The table is emptied even when some check-ins failed.
            m_htDocuments.Clear();
        }
        /// <summary>
        /// Returns true without contacting the provider when this storage never logged in; the
        /// login flags are not cleared here.
        /// </summary>
        public bool Logout()
        {
            if(!m_loginWasPerformed)
                return true;//no logout needed
            return m_pProvider.Logout("");
 
        }

        #region Mapping from/to working folder

        /// <summary>
        /// Get application (Revit) file path from workdir file path
        /// </summary>
        /// <param name="sWorkDirPath"></param>
        /// <returns></returns>
        public string GetAppPath(string sWorkDirPath, DocType doctype)
        {
            // Converts a working-directory path to the path seen through the mapped drive by
            // replacing the WorkingDirectory prefix with MappedDriveLetter, so sWorkDirPath must
            // start with WorkingDirectory. Permission files also move into a backup folder. Empty
            // input gives an empty result.
            string sAppPath = "";
            if (sWorkDirPath == "")
                return sAppPath;

            switch (doctype)
            {
                case DocType.Permission: //map file:
                                         //BRICSCAD_sample_10_dms0002845_84531ACD1ECC437a8DBFCB6E7C46763A-.dat
                                         //to
                                         //!0124075!\0138377\PDfiles\BRICSCAD_sample_10_84531ACD1ECC437a8DBFCB6E7C46763A-.dat
                    {

                        // Example with WorkingDirectory C:\pw and letter P::
                        // C:\pw\d0000001\proj_abc.dat first becomes P:\d0000001\proj_abc.dat; the
                        // name is then split at its last underscore into folder proj_backup and
                        // file abc.dat, giving P:\d0000001\proj_backup\abc.dat.
                        sAppPath = MappedDriveLetter + sWorkDirPath.Remove(0, WorkingDirectory.Length);
                        string sFilename = Path.GetFileName(sAppPath);
                        // With no underscore LastIndexOf returns -1, so the folder is just backup
                        // and the file name is kept whole.
                        string sBackupSubDir = sFilename.Substring(0, sFilename.LastIndexOf("_") + 1) + "backup\\";

                        sFilename = sFilename.Substring(sFilename.LastIndexOf("_") + 1, sFilename.Length - sFilename.LastIndexOf("_") - 1);

                        sAppPath = Path.GetDirectoryName(sAppPath) + "\\" + sBackupSubDir + sFilename;
                    }
                    break;
                default:
                    // Other types only get the prefix swap, e.g. C:\pw\d0000001\a.dwg becomes
                    // P:\d0000001\a.dwg.
                    sAppPath = MappedDriveLetter + sWorkDirPath.Remove(0, WorkingDirectory.Length);
                    break;
            }


            return sAppPath;
        }

        /// <summary>
        /// Get workdir file path from application (Revit) file path
        /// </summary>
        /// <param name="sAppPath"></param>
        /// <returns></returns>
        public string GetWorkDirPath(string sAppPath, DocType doctype)
        {
            // Inverse of GetAppPath: the MappedDriveLetter prefix is replaced by WorkingDirectory,
            // so sAppPath must start with the mapped letter. Empty input gives an empty result.
            string sWorkDirPath = "";

            if (sAppPath == "")
                return sWorkDirPath;
            switch (doctype)
            {
                case DocType.Permission: //map file:
                    //!0124075!\0138377\PDfiles\BRICSCAD_sample_10_84531ACD1ECC437a8DBFCB6E7C46763A-.dat
                    //to
                    //BRICSCAD_sample_10_dms0002845_84531ACD1ECC437a8DBFCB6E7C46763A-.dat
                    {

                        // Continuing the GetAppPath example, P:\d0000001\proj_backup\abc.dat
                        // becomes C:\pw\d0000001\proj_backup\abc.dat; the directory is cut just
                        // after the underscore of _backup, leaving C:\pw\d0000001\proj_, and
                        // appending the file name gives C:\pw\d0000001\proj_abc.dat again.
                        sWorkDirPath = WorkingDirectory + sAppPath.Remove(0, MappedDriveLetter.Length);
                        string sDir = Path.GetDirectoryName(sWorkDirPath);
                        // When the directory holds no _backup, LastIndexOf returns -1 and only the
                        // bare file name remains.
                        sWorkDirPath = sDir.Substring(0, sDir.LastIndexOf("_backup") + 1)
                            + Path.GetFileName(sWorkDirPath);

                    }
                    break;
                default:
                    sWorkDirPath = WorkingDirectory + sAppPath.Remove(0, MappedDriveLetter.Length);
                    break;
            }


            return sWorkDirPath;
        }

        /// <summary>
        /// Maps working directory
        /// </summary>
        /// <param name="bMap">true if need mapping, false if unmapping</param>
        /// <returns>true if succeeded</returns>
        bool MapWorkDir(bool bMap)
        {
            // Nothing can be mapped or unmapped without a working directory.
            if (WorkingDirectory == "")
                return false;


            uint dwFlags;

            if (bMap)
                dwFlags = DDD_ADD_DEFINITION;
            else
                dwFlags = DDD_REMOVE_DEFINITION;


            if (bMap)
            {
                StringBuilder sbPath = new StringBuilder(255);
                // When mapping, an existing definition of the letter is checked first, so an
                // existing mapping to the same directory is reused instead of defined again.
                if (QueryDosDevice(MappedDriveLetter, sbPath, 255) != 0)
                {

                    string sPath = sbPath.ToString().ToUpper();
                    // Targets of four characters or fewer are treated as having no usable target
                    // and fall through to DefineDosDevice.
                    if (sPath != "" && sbPath.Length > 4)
                    {
                        sPath = sPath.Substring(4); //remove \\?? prefix
                        if (!sPath.EndsWith("\\"))
                            sPath += "\\";
                        
                        // Both sides are upper-cased, slash-normalized and given a trailing
                        // backslash. Example: target \??\C:\pw\ becomes C:\PW\ and working
                        // directory C:/pw becomes C:\PW\, so they match and true is returned
                        // without a new definition.
                        string sTestedWorkingDir = WorkingDirectory.ToUpper().Replace("/", "\\");

                        if (!sTestedWorkingDir.EndsWith("\\"))
                            sTestedWorkingDir += "\\";
 
                        // A letter already mapped to another directory is left alone and mapping
                        // fails, which makes Login and InitWorkDirMapping report failure.
                        if (sPath !=sTestedWorkingDir )//path exist but points to different directory
                            return false;
                        else
                            return true;                        //path exist and point to our working dir - no mapping needed just return true
                    }
                }
            }

            //workdir not exists so define dos device
            return DefineDosDevice(dwFlags, MappedDriveLetter, WorkingDirectory + "\\");
        }

        #endregion

        #region Working with documents in memory
        /// <summary>
        /// Create in memory DsDocument
        /// </summary>
        /// <returns></returns>
        public DsDocument CreateDSDocument(DocType doctype)
        {
            // Every document is created here: it gets the next DocID (1 for the first after
            // Initialize), no host ID yet, handlers that relay its workshared events, and an entry
            // in the table. Callers fill in paths and flags afterwards.
            DsDocument oNewDoc = new DsDocument(m_pProvider, doctype);
            oNewDoc.DocID = ++m_lDocCounter;
            oNewDoc.AppID = IntPtr.Zero; //so far; might be overwritten after
            oNewDoc.WorksharedFileChanged += new DsDocument.WorksharedFileChangedEventHandler(Document_WorksharedFileChanged);
            oNewDoc.WorksharedFileLocked += new DsDocument.WorksharedFileLockedEventHandler(Document_WorksharedFileLocked);
            m_htDocuments.Add(oNewDoc.DocID, oNewDoc);
            return oNewDoc;
        }

        /// <summary>
        /// Relays a document's change to WorksharedFileChanged with the local copy from
        /// GetLocalCopyDoc; no lookup is done when nothing is subscribed.
        /// </summary>
        void Document_WorksharedFileChanged(DsDocument oChangedDoc)
        {
            if (WorksharedFileChanged != null)
            {
                WorksharedFileChanged(oChangedDoc, GetLocalCopyDoc(oChangedDoc));
            }
        }

        /// <summary>
        /// Same relay for lock changes, passing the lock state through unchanged.
        /// </summary>
        void Document_WorksharedFileLocked(DsDocument oChangedDoc, bool bIsLocked)
        {
            if (WorksharedFileLocked != null)
            {
                WorksharedFileLocked(oChangedDoc, GetLocalCopyDoc(oChangedDoc), bIsLocked);
            }
        }

        /// <summary>
        /// Create DsDocument from Working directory file path
        /// </summary>
        /// <param name="sWorkDirPath"></param>
        /// <param name="doctype">Type of document to create</param>
        /// <returns></returns>
        public DsDocument CreateDocument(string sWorkDirPath, DocType doctype)
        {
            // Returns null when login or drive mapping cannot be established.
            if (!IsConnected())
                return null;

            

            DsDocument oDoc = null;

            // Flag -1 is passed for every type except Permission, which is created with flag 0.
            int iFlags = -1;
            if (DocType.Permission == doctype)
                iFlags = 0;//create as backup document = for Permissions files
            string sODMAID = m_pProvider.CreateDocument(sWorkDirPath, iFlags);

            // An empty ODMAID means the provider created nothing, and null is returned.
            if (sODMAID != "")
            {
                Logger.WriteTrace("Document from: " + sWorkDirPath + " is created as " + sODMAID);
                // Only Permission and RevitType are registered; for any other type the server
                // document exists but null is returned.
                switch (doctype)
                {
                    case DocType.Permission:
                    case DocType.RevitType:
                        {
                            oDoc = CreateDSDocument(doctype);
                            oDoc.IsNew = true;
                            oDoc.IsReadOnly = false;
                            oDoc.IsRemote = true;
                            oDoc.DocumentODMAID = sODMAID;
                            oDoc.WorkDirFilePath = sWorkDirPath;

                        }
                        break;

                }

            }

            return oDoc;

        }

        /// <summary>
        /// Linear scan on AppFilePath ignoring case; with several matches, the one returned depends
        /// on the hash table's enumeration order.
        /// </summary>
        public DsDocument GetDocumentByAppPath(string sAppFilePath)
        {
            foreach (DsDocument oDoc in m_htDocuments.Values)
            {
                if (oDoc.AppFilePath.ToUpper() == sAppFilePath.ToUpper())
                {
                    return oDoc;
                }
            }

            return null;
        }

        /// <summary>
        /// Get the flag about the existing of the opened document with the same path
        /// </summary>
        /// <param name="sAppFilePath"></param>
        /// <returns></returns>
        public bool IsDocumentOpenedInApp(string sAppFilePath)
        {
            // Only documents currently open in the host count. A local copy also counts when its
            // central file has the path, so a central file reports as open while any of its local
            // copies is.
            foreach (DsDocument oDoc in m_htDocuments.Values)
            {
                if (oDoc.IsOpenInRevit)
                {
                    if (oDoc.AppFilePath.ToUpper() == sAppFilePath.ToUpper())
                    {
                        return true;
                    }
                    else if(oDoc.DocType == DocType.LocalCopy &&
                            oDoc.CentralFile != null && oDoc.CentralFile.AppFilePath.ToUpper() == sAppFilePath.ToUpper())
                    {
                        return true;
                    }
                }
            }

            return false;
        }

        /// <summary>
        /// Same case-ignoring scan as GetDocumentByAppPath, but on WorkDirFilePath.
        /// </summary>
        internal DsDocument GetDocumentByWorkDir(string sWorkDirFilePath)
        {
            foreach (DsDocument oDoc in m_htDocuments.Values)
            {
                if (oDoc.WorkDirFilePath.ToUpper() == sWorkDirFilePath.ToUpper())
                {
                    return oDoc;
                }
            }

            return null;
        }

        /// <summary>
        /// Get DsDocument by it's ID
        /// </summary>
        /// <param name="lDocID"></param>
        /// <returns></returns>
        public DsDocument GetDocumentByID(long lDocID)
        {
            // Direct hash lookup on DocID; unknown IDs give null.
            if (m_htDocuments.Contains(lDocID))
                return (DsDocument)(m_htDocuments[lDocID]);

            return null;
        }

        /// <summary>
        /// Get DsDocument by it's Revit ID
        /// </summary>
        /// <param name="oAppID"></param>
        /// <returns></returns>
        public DsDocument GetDocumentByAppID(IntPtr oAppID)
        {
#region address_the_issue_with_changing_links_visibility_twice
            // Linear scan on AppID; the first match in table order wins.
            foreach (DsDocument oDoc in m_htDocuments.Values)
            {
                if (oDoc.AppID == oAppID)
                {
                    return oDoc;
                }
            }
#endregion
            return null;
        }

        /// <summary>
        /// Exact, case-sensitive comparison, unlike the path lookups above.
        /// </summary>
        internal DsDocument GetDocumentByODMAID(string ODMAID)
        {
            foreach (DsDocument oDoc in m_htDocuments.Values)
            {
                if (oDoc.DocumentODMAID== ODMAID)
                     return oDoc;
            }
            return null;
        }

        /// <summary>
        /// Pushes the current polling settings to every tracked document.
        /// </summary>
        public void UpdatePollingIntevalsForAllDocuments()
        {
            foreach (DsDocument oDoc in m_htDocuments.Values)
            {
                oDoc.UpdatePollingIntervals();
            }
        }


        /// <summary>
        /// Opens a document in readonly mode
        /// </summary>
        /// <param name="sWorkDirFilePath"></param>
        /// <returns></returns>
        public bool OpenDocumentReadOnly(string sWorkDirFilePath, ref string sLocalPath,
            ref string sDocumentODMAID, bool bIsPermissionFile)
        {

            // The working-directory path is first turned into an ODMAID; an unknown path fails
            // before the provider is asked to open anything.
            sDocumentODMAID = m_pProvider.LocalPathToODMAID(sWorkDirFilePath);
            if (sDocumentODMAID == "")
                return false;


            // On success sLocalPath holds the local copy; bIsPermissionFile is forwarded to the
            // provider unchanged.
            sLocalPath = m_pProvider.OpenDocumentReadonly(sDocumentODMAID, bIsPermissionFile);
            if (sLocalPath != "")
                return true;

            return false;
        }

        /// <summary>
        /// Opens a document in write mode (check-out)
        /// </summary>
        /// <param name="sWorkDirFilePath"></param>
        /// <returns></returns>
        internal bool OpenDocumentReadWrite(string sWorkDirFilePath, ref string sLocalPath,
            ref string sDocumentODMAID, ref bool bIsReadOnly, bool bSilent, ref bool bCancelled)
        {
            // Reset first so a value left by the caller cannot leak through; the provider sets it
            // to true when it could only provide a read-only copy.
            bIsReadOnly = false;
            sDocumentODMAID = m_pProvider.LocalPathToODMAID(sWorkDirFilePath);
            if (sDocumentODMAID == "")
                return false;

            // The last argument is false here, whereas the DDE path passes true.
            sLocalPath = m_pProvider.OpenDocumentReadWrite(sDocumentODMAID, 
                ref bIsReadOnly, bSilent, ref bCancelled, false);
            if (sLocalPath != "")
                return true;

            return false;
        }


        /// <summary>
        /// Check if given path consistent with workgir naming
        /// </summary>
        /// <param name="sFilePath"></param>
        /// <returns></returns>
        public bool IsPathPointsToWorkDir(string sFilePath)
        {
            /*
             * Pattern for path validation - works having file path notation: 
             * <Some path>\dmsXXXXX(\ver00001)?\<File name.ext>
             * */
            String m_semanticPathPattern = @"^.+\\((dms\d{5})|(d\d{7}))(\\ver\d{5})?\\[^\\]+$";

            // Accepts a path whose parent folder is dms plus five digits or d plus seven digits,
            // optionally followed by a ver plus five digits folder, then a single file name,
            // ignoring case. Example: X:\a\dms00012\ver00003\plan.dwg and X:\d0000012\plan.dwg
            // match; X:\a\plan.dwg does not.
            Regex oRegExp = new Regex(m_semanticPathPattern, RegexOptions.IgnoreCase);
            if (!oRegExp.IsMatch(sFilePath))
                return false;

            return true;
        }




        #region Dialogboxes Management
        /// <summary>
        /// Check if specified path point to document file
        /// in our working directoru
        /// </summary>
        /// <param name="sFilePath"></param>
        /// <returns></returns>
        public ErrStatus IsPWFile(string sFilePath)
        {

            // A path with a URI authority, such as a UNC share, is a disk path. For each drive
            // whose name prefixes the path: with no letter resolved yet, the path must follow the
            // work-folder naming and the drive must be a DOS device mapping; with a resolved
            // letter it must be that letter.
            Uri uri = new Uri(sFilePath);

            if (!String.IsNullOrEmpty(uri.Authority))
            {
                //doesn't start with <DriveLetter>:\\
                return ErrStatus.OpenFromDisk;
                
            }

            
            foreach (DriveInfo info in DriveInfo.GetDrives())
            {
                // DriveInfo names look like C:\; dropping the last character gives C:, which is
                // compared against the upper-cased path.
                String DriveLetter = info.Name.ToUpper();
                DriveLetter = DriveLetter.Remove(DriveLetter.Length - 1);
                /* Check DriveLetter:\\ prefix*/
                if (sFilePath.ToUpper().StartsWith(DriveLetter))
                {
                    if (m_sMappedDriveLetter == "")
                    {//need to validate it since maybe we found DOS device mapped by other way
                        if (!IsPathPointsToWorkDir(sFilePath))
                        {//simplest way to determine if specified path points to working directory:
                            // check if it satisfy semantic naming
                            return ErrStatus.OpenFromDisk;
                        }
                        StringBuilder sbPath = new StringBuilder(255);
                        if (QueryDosDevice(DriveLetter, sbPath, 255) != 0)
                        {

                            string sPath = sbPath.ToString();
                            // Real DOS device mappings report targets in the \??\ form; other
                            // drives are skipped and the next drive is tried.
                            if (String.IsNullOrEmpty(sPath) || !sPath.StartsWith(@"\??\"))
                                continue; // skip non-mapped dos device path
                            else
                                return ErrStatus.OK;

                        }
                    }
                    else
                    {
                        // The cached letter is compared case-sensitively with the upper-cased
                        // drive name.
                        if (m_sMappedDriveLetter != DriveLetter)
                        {
                            return ErrStatus.OpenFromDisk;
                        }
                        else
                            return ErrStatus.OK;
                    }



                }
            }
            // Also reached when no drive prefixes the path or QueryDosDevice fails for the
            // matching drive.
            return ErrStatus.OK;
        }
        /// <summary>
        /// This method prepare document file (where the given path point to) and checkout
        /// it or copy it. 
        /// </summary>
        /// <param name="sFilePath"></param>
        /// <param name="docType"></param>
        /// <param name="oDoc"></param>
        /// <param name="bSilent"></param>
        /// <param name="bAsReadOnly"></param>
        /// <returns></returns>
        public ErrStatus PrepareFileForOpening(string sFilePath, DocType docType,ref  DsDocument oDoc, bool bSilent, bool bAsReadOnly, bool bCheckoutRequired)
        {            


            // First rejects paths that are not on the mapped drive using the same drive scan as
            // IsPWFile, then opens the document read-only or read-write through its
            // working-directory path and registers it.
            Uri uri = new Uri(sFilePath);

            if (!String.IsNullOrEmpty(uri.Authority))
            {
                //doesn't start with <DriveLetter>:\\
                return ErrStatus.OpenFromDisk;
            }

            foreach (DriveInfo info in DriveInfo.GetDrives())
            {
                 String DriveLetter = info.Name.ToUpper();
                 DriveLetter = DriveLetter.Remove(DriveLetter.Length - 1);
                /* Check DriveLetter:\\ prefix*/
                if (sFilePath.ToUpper().StartsWith(DriveLetter))
                {
                    if (m_sMappedDriveLetter == "")
                    {//need to validate it since maybe we found DOS device mapped by other way
                        if (!IsPathPointsToWorkDir(sFilePath))
                        {//simplest way to determine if specified path points to working directory:
                            // check if it satisfy semantic naming
                            return ErrStatus.OpenFromDisk;
                        }
                        StringBuilder sbPath = new StringBuilder(255);
                        if (QueryDosDevice(DriveLetter, sbPath, 255) != 0)
                        {

                            string sPath = sbPath.ToString();
                            // A real mapping found while the letter is still unresolved:
                            // IsConnected logs in and maps, which resolves the letter as a side
                            // effect that the check after the loop relies on; if it fails the path
                            // is treated as a disk path.
                            if (String.IsNullOrEmpty(sPath) || !sPath.StartsWith(@"\??\"))
                                continue; // skip non-mapped dos device path
                            else
                            {//path found but not initialized yet - will try to init from provider
                                //request

                                if (!IsConnected())
                                    return ErrStatus.OpenFromDisk;
                                else
                                    continue;
                            }
                                
                        }
                    }
                    else
                    {
                        if (m_sMappedDriveLetter != DriveLetter)
                        {
                            return ErrStatus.OpenFromDisk;
                        }
                        else
                            continue;
                    }



                }
            }

            // After the scan the letter must be known and the path must start with it followed by
            // a backslash.
            if (String.IsNullOrEmpty(m_sMappedDriveLetter))
                return ErrStatus.OpenFromDisk;
            if (!sFilePath.ToUpper().StartsWith(MappedDriveLetter + "\\"))
            {
                return ErrStatus.OpenFromDisk;
            }


            // For Permission the backup-folder layout is undone as well; other types only get the
            // prefix swap.
            string sWorkDirFilePath = GetWorkDirPath(sFilePath, docType);
            string sLocalPath = "";
            string sDocumentODMAID = "";
            bool bIsReadOnly = bAsReadOnly;
            bool bCancelled = false;

            if(String.IsNullOrEmpty(sWorkDirFilePath))
                return ErrStatus.Fail;

            

            bool bOpenResult = false;
            if (bAsReadOnly)
            {
                bOpenResult = OpenDocumentReadOnly(sWorkDirFilePath, ref sLocalPath, ref sDocumentODMAID, false);              

            }
            else
            {//open read-write
                bOpenResult = OpenDocumentReadWrite(sWorkDirFilePath, ref sLocalPath,
                    ref sDocumentODMAID, ref bIsReadOnly, bSilent, ref bCancelled);
                // A cancelled check-out returns Cancel; other failures fall through to Fail below.
                if (!bOpenResult)
                {
                    if (bCancelled)
                        return ErrStatus.Cancel;

                }

            }

            if (!bOpenResult)
            {
                if (bCancelled)
                    return ErrStatus.Cancel;

                return ErrStatus.Fail;
            }
           
            // A requested write open that came back read-only counts as failure only in silent
            // mode; interactively the caller gets a read-only document.
            if (bIsReadOnly)
            {
                if (bSilent&&!bAsReadOnly)
                    return ErrStatus.Fail; //file checkout failed
            }
            
            oDoc = CreateDSDocument(docType);
            oDoc.WorkDirFilePath = sLocalPath;
            // The ODMAID is looked up again from the local path the provider returned, not reused
            // from the open call.
            oDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(sLocalPath);
            oDoc.IsReadOnly = bIsReadOnly;
            oDoc.IsRemote = true;

            


            return ErrStatus.OK;


        }

        /// <summary>
        /// Save CF in server and checkout it's pdf
        /// </summary>
        /// <param name="sCentralFilePath"></param>
        /// <param name="oCentralDoc"></param>
        /// <returns>0-ok,1-fail</returns>
        public ErrStatus PrepareCentralFileForOpening(string sCentralFilePath, 
            ref DsDocument oCentralDoc, bool bCheckoutRequired)
        {
            ErrStatus retStatus;
            // Always silent and read-write, so a central file that cannot be checked out yields
            // Fail instead of a read-only document.
            retStatus = PrepareFileForOpening(sCentralFilePath, 
                 DocType.CentralFile,ref oCentralDoc, true, false, bCheckoutRequired);

            if (retStatus == ErrStatus.OK)
            {
                // Permission documents must initialize before polling starts; on failure Fail is
                // returned while the central document stays registered.
                if (!oCentralDoc.InitializePermissionDocuments(false))
                    return ErrStatus.Fail;
                else
                    oCentralDoc.StartPolling(true);//otherwise we will miss errors of permission files check-out, etc

            }

            return retStatus;


        }

        /// <summary>
        /// Connects lazily: Login runs only while not connected, and its result becomes the
        /// connection flag. Almost every dialog and server call in this class starts here and
        /// returns OpenFromDisk, false or an empty string when it fails.
        /// </summary>
        public bool IsConnected()
        {
            if (!m_bIsConnected)
            {
                m_bIsConnected = Login();
            }

            return m_bIsConnected;
        }


        /// <summary>
        /// Returns false without doing anything once a login has been recorded; otherwise logs in
        /// with AppWindow as owner and then maps the working directory. A failed mapping logs out
        /// again with a message naming the drive letter, and the flag records whether both steps
        /// succeeded.
        /// </summary>
        bool Login()
        {
            bool bRetVal = false;
            if (!m_loginWasPerformed)
            {


                if (m_pProvider.Login(AppWindow.Handle))
                {
                    Logger.WriteTrace("Revit integration logged in to PW");
                    bRetVal = InitWorkDirMapping();
                    if (!bRetVal)
                    {
                        m_pProvider.Logout(string.Format(LocalizedStrings.DriveMappingFail, MappedDriveLetter));
                    }
                }
                m_loginWasPerformed = bRetVal;
            }
            return bRetVal;           

        }

        /// <summary>
        /// Initialize working directory mapping
        /// </summary>
        bool InitWorkDirMapping()
        {
            // Requires a working directory from the provider; the progress bar is disabled and
            // document caching enabled before mapping.
            if (WorkingDirectory == "")
                return false;

            //disable all PW search builder and document cache progress
            m_pProvider.DisableProgressBar();
            m_pProvider.EnableDocumentCache(true);

            if (MapWorkDir(true))
                return true;
            // Clears the cached directory so the next attempt asks the provider again.
            m_sWorkDirPath = "";
            return false;

        }

        /// <summary>
        /// Show multiple family LoadDlg
        /// </summary>
        /// <param name="oDocList"></param>
        /// <returns></returns>
        public ErrStatus LoadMultipleFamilyDialog(out List<DsDocument> oDocList, string sDialogTitle, 
            string sFileDialogFilters)
        {
            // Shows the provider's multi-select dialog until every chosen file has an allowed
            // extension, then registers each as a read-only remote Family document. The provider's
            // cancel flag maps to OpenFromDisk and an empty selection to Cancel.
            List<string> sFilesPathsList = new List<string>();
            oDocList = new List<DsDocument>();

            if (!IsConnected())
                return ErrStatus.OpenFromDisk;

            List<string> alValidExt = new List<string>(0);
            // alValidExt is filled by the parser with the extensions taken from the host's filter
            // string.
            string sFileFilter =  ParseOpenFileDialogFilters(sFileDialogFilters, ref alValidExt);
            if(string.IsNullOrEmpty(sFileFilter))
                return ErrStatus.OpenFromDisk;

       
            string sFileNames;
            bool bCancelled;
            bool IsListValidated;

            do
            {

                sFileNames = "";
                bCancelled = false;
                sFilesPathsList.Clear();
                sFileNames = m_pProvider.SelectAndOpenDocuments(ref bCancelled, sDialogTitle, sFileFilter);// name of PW File Dialog control
                if (bCancelled)
                    return ErrStatus.OpenFromDisk;
                if (null == sFileNames || "" == sFileNames)//user cancel
                    return ErrStatus.Cancel;

                // The provider returns the selected paths joined by |; empty pieces, such as one
                // after a trailing |, are skipped.
                string[] sFilesList = sFileNames.Split(new char[] { '|' });
                IsListValidated = true;

                foreach (string sFilePath in sFilesList)
                {
                    if (string.IsNullOrEmpty(sFilePath))
                        continue;
                    string sExtFromFile = Path.GetExtension(sFilePath).ToLower();

                    // One wrong extension rejects the whole selection and the dialog is shown
                    // again.
                    if (!alValidExt.Contains(Path.GetExtension(sExtFromFile).ToLower()))
                    {
                        MessageBox.Show(Instance.AppWindow, 
                            LocalizedStrings.WrongFileExtMsg, LocalizedStrings.GeneralDlgTitle,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        IsListValidated = false;
                        break;
                    }

                    // Replaces the first two characters, drive letter and colon, with
                    // MappedDriveLetter; e.g. C:\d0000001\a.rfa becomes P:\d0000001\a.rfa when the
                    // letter is P:.
                    sFilesPathsList.Add(MappedDriveLetter + sFilePath.Substring(2));//remove char C:
                }
                //check if all files extentions valid
            } while (!IsListValidated);
            //only family files we will deal with
            foreach (string sFilePath in sFilesPathsList)
            {
                DsDocument oDoc;
                oDoc = CreateDSDocument(DocType.Family);
                // Here AppFilePath is set rather than WorkDirFilePath, and the ODMAID is then read
                // from WorkDirFilePath.
                oDoc.AppFilePath =sFilePath;
                oDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(oDoc.WorkDirFilePath);
                oDoc.IsReadOnly = true;
                oDoc.IsRemote = true;

                oDocList.Add(oDoc);

            }


          

            return ErrStatus.OK;
        }
        #endregion
        /// <summary>
        /// Get open dialog filter for document by it's path
        /// </summary>
        /// <param name="sFilePath"></param>
        /// <returns></returns>
        private string GetOpenDialogFilterByPath(string sFilePath, ref List<string> alValidExt)
        {
            // Builds a one-entry filter for the file's extension, e.g. a .dwg path gives the
            // DWGExt description followed by |*.dwg||, and adds the extension to alValidExt. An
            // unknown extension gives an empty string and leaves the list untouched.
            string sFilter="";
            string sExtFromFile = Path.GetExtension(sFilePath).ToLower();
            if (m_htFileExtensions.Contains(sExtFromFile))
            {
                sFilter = m_htFileExtensions[sExtFromFile].ToString() + "|*"+sExtFromFile;
                alValidExt.Add(sExtFromFile);
            }
            if (!string.IsNullOrEmpty(sFilter))
                sFilter += "||";

            return sFilter;

            
        }

        /// <summary>
        /// Open select link Dialog box
        /// </summary>
        /// <param name="oLinkDoc"></param>
        /// <returns></returns>
        public ErrStatus SelectLinkToReplace(ref DsDocument oLinkDoc, string sMasterDocPath, 
            string sLinkPathToReplace, string sDocumentToHighlightOdmaId) 
        {
            // Offers a server dialog restricted to the type of the link being replaced; an
            // extension with no filter entry returns Cancel rather than OpenFromDisk.
            if (!IsConnected())
                return ErrStatus.OpenFromDisk;

            List<string> alValidExt = new List<string>(0);
            string dialogFileFilter = GetOpenDialogFilterByPath(sLinkPathToReplace, ref alValidExt);
            if(string.IsNullOrEmpty(dialogFileFilter))
                return ErrStatus.Cancel;

            // The master path is mapped with DocType.CADLink, which uses the plain prefix swap,
            // and because bIsImport is false the chosen document may not be the master itself.
            return SelectReferenceToAttach(GetWorkDirPath(sMasterDocPath,DocType.CADLink), 
                ref oLinkDoc, 
                GetTypeByExtension(Path.GetExtension(sLinkPathToReplace).ToLower()), 
                false,  LocalizedStrings.SelectLinkTitle, dialogFileFilter,
                sDocumentToHighlightOdmaId, false);
        }

        private string GetFileExtensionFromFilterString(string sSourceString)
        {
            /*
             * 
             * sSourceString maybe :
             *  "Print(*.pltx)" 
             * or
             *  "AutoCAD(*.dwg,*.dxf)"
             *  or
             *  
             *  "*.*"
             * result : 
             *  ".pltx"
             * or 
             *  ".dwg"
             * or
             *  ".*"
             * */
            string sRetExt="";
            int iStart = 0, iEnd = 0;
            if (!string.IsNullOrEmpty(sSourceString))
            {
                // Takes the text from the first *. up to the next closing parenthesis or the end.
                // Traced: Print(*.pltx) gives start 6 and end 12, so *.pltx; a bare dxf has
                // neither marker and becomes *.dxf; .dwg becomes *.dwg. The result keeps the *.
                // prefix, so callers drop one character to get the dotted extension.
                iStart = sSourceString.IndexOf("*.", iStart);
                if (iStart < 0)
                    iStart = 0;
                iEnd = sSourceString.IndexOf(")", iStart);
                if (iEnd < 0)
                    iEnd = sSourceString.Length;
                sRetExt = sSourceString.Substring(iStart,iEnd-iStart);
                sRetExt = sRetExt.Trim().ToLower();
                if (!sRetExt.StartsWith("*."))
                {
                    if (sRetExt.StartsWith("."))
                        sRetExt = "*" + sRetExt;
                    else
                    sRetExt = "*." + sRetExt;
                }

            }

            return sRetExt;

        }

        public string ParseOpenFileDialogFilters(string sOriginalFileFilters,
            ref List<string> alValidExt)
        {/*
          * input filters contain items like:
          *  AutoCAD|*.dwg*.dxf;Project|*.RVT;*.ADSK
          * Revit require from us following filter format:
          *  Drawings (*.dwg,*.dxf;*.dgn;*.rvt)|*.dwg;*.dxf|AutoCAD 2d Files (*.dwg)|*.dwg|AutoCAD 2D Files (*.dxf)|*.dxf|..(etc).. |*.*||
          * */
            string sRetString = "";

            // Entries are split on ; first, so by the time a single entry is split on these
            // separators only commas remain to separate its extensions.
            char[] charSeparator = new char[] {',', ';' };
            string[] filtersList;
            string sExtPart, sDescPart;
            string[] sExtList;
            List<string> alLocalList;

            if (string.IsNullOrEmpty(sOriginalFileFilters))
                return sRetString;//return empty string

            // Traced: CAD(*.dwg,*.dxf);Any(*.*) splits into two entries. The first gives pieces
            // CAD(*.dwg and *.dxf), hence extensions *.dwg and *.dxf, description CAD(*.dwg,*.dxf)
            // and pattern *.dwg;*.dxf; the *.* entry is dropped. The result is
            // CAD(*.dwg,*.dxf)|*.dwg;*.dxf|| and alValidExt holds .dwg and .dxf.
            filtersList = sOriginalFileFilters.Split(new char[] { ';' });

            foreach (string filterPart in filtersList)
            {
                if (!string.IsNullOrEmpty(filterPart))
                {//split first
                    sDescPart = "";
                    sExtPart = "";
                    sExtList = filterPart.Split(charSeparator);
                    alLocalList = new List<string>(0);
                    foreach (string sExt in sExtList)
                    {
                        string sStringToSearch = GetFileExtensionFromFilterString( sExt);
                        if(!string.IsNullOrEmpty(sStringToSearch)&&!("*.*"==sStringToSearch))
                        {
                            // alValidExt collects dotted extensions across all entries without
                            // duplicates, while alLocalList stops the same extension appearing
                            // twice inside one entry.
                            if(!alValidExt.Contains(sStringToSearch.Substring(1))) 
                                alValidExt.Add(sStringToSearch.Substring(1));
                            if(!alLocalList.Contains(sStringToSearch.Substring(1)))     
                            {
                                alLocalList.Add(sStringToSearch.Substring(1));
                                sDescPart += sExt + ",";
                                sExtPart += sStringToSearch + ";";
                            }
                        }
                    }

                    if (!string.IsNullOrEmpty(sDescPart))
                    {
                        sDescPart = sDescPart.Substring(0, sDescPart.Length - 1);
                        // Restores the closing parenthesis when the last piece did not carry one.
                        if (!sDescPart.Trim().EndsWith(")"))
                            sDescPart += ")";
                        sRetString += sDescPart + "|" + sExtPart;//last ";" we are removing below
                        // Strips the ; that ends sExtPart, which is the last character of the
                        // accumulated string at this point.
                        sRetString = sRetString.Substring(0, sRetString.Length - 1);//removing last ";"
                        sRetString += "|";
                    }

                }

            }
            if (!string.IsNullOrEmpty(sRetString))
                sRetString += "|";//pw panel require "|" at the end of string otherwise it will show assertion
            
            
            // No usable extension, for example only *.* entries, yields an empty filter, which
            // callers treat as OpenFromDisk; the count includes anything the caller passed in.
            if (alValidExt.Count == 0)
                sRetString = "";

            return sRetString;

        }
        public ErrStatus OpenFileDialog(ref DsDocument oDoc, bool bReadOnly, 
            string sDialogTitle, string sFileDialogFilters)
        {
            // Loops until the user picks a file with an allowed extension. Read-only requests use
            // the copy-out dialog; otherwise the open dialog may turn bReadOnly on. The provider's
            // cancel flag returns OpenFromDisk and a false dialog result returns Cancel.
            if (!IsConnected())
                return ErrStatus.OpenFromDisk;

            List<string> alValidExt = new List<string>(0);
            string sFileFilter = ParseOpenFileDialogFilters(sFileDialogFilters, ref alValidExt);
            if (string.IsNullOrEmpty(sFileFilter))
                return ErrStatus.OpenFromDisk;

            string sSelectedDocPath;
            
            do
            {
                sSelectedDocPath="";
                bool bCancelled = false;
                bool bDialogResult = false;
                bool bReadonlyOpenSelected=false;

                if (bReadOnly)
                {
                    bDialogResult = m_pProvider.CopyOutFileDialog(ref sSelectedDocPath, ref bCancelled,
                        sDialogTitle, sFileFilter);
                }
                else
                {
                    bDialogResult = m_pProvider.OpenDocumentDialog(ref sSelectedDocPath, ref bReadOnly,
                        ref bCancelled, sDialogTitle, sFileFilter, ref bReadonlyOpenSelected);
                }

                // Checked before the dialog result: choosing the read-only option in a write
                // dialog shows an error and re-opens the dialog.
                if (bReadonlyOpenSelected)
                {
                    MessageBox.Show(Instance.AppWindow,
                        bReadOnly ? LocalizedStrings.CannotOpenSelectedDocument :
                        LocalizedStrings.CannotCheckOutSelectedDocument,
                        LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK,
                        MessageBoxIcon.Error);
                    continue;
                }

                if (!bDialogResult)
                    return ErrStatus.Cancel;

                if (bCancelled)
                    return ErrStatus.OpenFromDisk;

                if(alValidExt.Contains(Path.GetExtension(sSelectedDocPath).ToLower()))
                   break;
               else 
                {
                    MessageBox.Show(Instance.AppWindow,
                            LocalizedStrings.WrongFileExtMsg, LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK,
                            MessageBoxIcon.Exclamation);
                    // A wrong extension closes the document the provider just opened before asking
                    // again.
                    m_pProvider.CloseDocument(sSelectedDocPath);
                    continue;

                }

            } while (true);

        
            // The type follows the chosen file's extension, and the read-only flag is whatever the
            // dialog left.
            oDoc = CreateDSDocument(GetTypeByExtension(Path.GetExtension(sSelectedDocPath).ToLower()));
            oDoc.WorkDirFilePath = sSelectedDocPath;
            oDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(sSelectedDocPath);
            oDoc.IsReadOnly = bReadOnly;
            oDoc.IsRemote = true;
            
            
            return ErrStatus.OK;
        }

        public ErrStatus SelectFileByTypeDialog(ref DsDocument oDoc, DocType doctype,string sDlgTitle)
        {

            if (!IsConnected())
                return ErrStatus.OpenFromDisk;

            // Accepted extensions come from GetExtensionsByType, separately from the display
            // filter chosen below; a type with no case in the switch keeps a null filter.
            ArrayList alExts = GetExtensionsByType(doctype);

            string dialogFileFilter=null;


            string sSelectedDocPath;

            switch (doctype)
            {
                case DocType.ProjTemplate:
                    dialogFileFilter = LocalizedStrings.TemplateDescr + "|*.rte||";
                    break;
                case DocType.FamilyTemplate:
                    dialogFileFilter = LocalizedStrings.FamilyTemplateDescr + "|*.rft||";
                    break;
                case DocType.Project:
                    dialogFileFilter = LocalizedStrings.ProjectDescr + "|*.rvt||";
                    break;
                case DocType.Image:
                    dialogFileFilter = LocalizedStrings.AllimagesExt +
                        "|*.bmp;*.jpg;*.jpeg;*.png;*.tif|" +
                        LocalizedStrings.BitmapFilesExt +
                        "|*.bmp|" +
                        LocalizedStrings.JPEGFilesExt +
                        "|*.jpg;*.jpeg|" +
                        LocalizedStrings.PNGExt +
                        "|*.png|" +
                        LocalizedStrings.TIFFExt +
                        "|*.tif||";

                    break;
                case DocType.DGNSeed:
                    if (alExts.Contains(".dgn"))
                        dialogFileFilter = LocalizedStrings.DGNExt + "|*.dgn||";
                    break;
                case DocType.ExportLayers:
                    dialogFileFilter = LocalizedStrings.ExportLayersDescr + "|*.txt||";
                    break;
                case DocType.TextFile:
                    dialogFileFilter = LocalizedStrings.TextFilesDescr + "|*.txt||";
                    break;
                case DocType.LinetypesFile:
                    dialogFileFilter = LocalizedStrings.LinetypesFilesDescr + "|*.lin||";
                    break;
                case DocType.PatternsFile:
                    dialogFileFilter = LocalizedStrings.PatternsFilesDescr + "|*.pat||";
                    break;
                case DocType.LibraryFile:
                    dialogFileFilter = LocalizedStrings.LibraryFilesDescr + "|*.adstlib||";
                    break;
                case DocType.ImportView2D:
                    dialogFileFilter = LocalizedStrings.AllImportView2DDescr +
                        "|*.rvt;*.adsk|" +
                        LocalizedStrings.ProjectDescr + "|*.rvt|" +
                        LocalizedStrings.AutodeskExForDescr + "|*.adsk||";
                    break;
                case DocType.GbXML:
                    dialogFileFilter = LocalizedStrings.XMLFilesDescr + "|*.xml||";
                    break;
                case DocType.BuildingComp:
                    dialogFileFilter = LocalizedStrings.AutodeskExForDescr + "|*.adsk||";
                    break;
                case DocType.IFC:
                    dialogFileFilter = LocalizedStrings.IFCDescr + "|*.ifc||";
                    break;
                case DocType.ImportIFC:
                    dialogFileFilter = LocalizedStrings.ImportIFCDescr + "|*.txt||";
                    break;
            }



            do
            {
                sSelectedDocPath = "";
                bool bCancelled = false;

                // A false dialog result returns Cancel; a true result with the cancel flag set
                // returns OpenFromDisk. A wrong extension closes the document again and re-shows
                // the dialog.
                if (m_pProvider.CopyOutFileDialog(ref sSelectedDocPath, ref bCancelled,
                    sDlgTitle, dialogFileFilter))
                {
                    if (bCancelled)
                        return ErrStatus.OpenFromDisk;

                    if (alExts.Contains(Path.GetExtension(sSelectedDocPath).ToLower()))
                        break;
                    else
                    {
                        MessageBox.Show(Instance.AppWindow, LocalizedStrings.WrongFileExtMsg, LocalizedStrings.GeneralDlgTitle,
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        m_pProvider.CloseDocument(sSelectedDocPath);
                        continue;
                    }

                }

                return ErrStatus.Cancel;

            } while (true);

            oDoc = CreateDSDocument(doctype);
            oDoc.WorkDirFilePath = sSelectedDocPath;
            oDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(sSelectedDocPath);
            // Files picked this way are always registered read-only.
            oDoc.IsReadOnly = true;
            oDoc.IsRemote = true;
            
            
            return ErrStatus.OK;

        }


        /// <summary>
        /// Load Reference dialog
        /// </summary>
        /// <param name="oDoc"></param>
        /// <param name="bIsImport">If import - we remove ourself from valid extensions list</param>
        /// <returns></returns>
        public ErrStatus SelectReferenceToAttach(string sMasterWorkDirPath, 
            ref DsDocument oDoc, DocType doctype, bool bIsImport, string sDialogTitle, string sFileDialogFilters,
            string sDocumentToHighlightOdmaId, bool bEnableOpenFromDisk)
        {
            // Needs a connection and at least one usable extension in the host filter; otherwise
            // the caller falls back to disk.
            if (!IsConnected())
                return ErrStatus.OpenFromDisk;

            PWIntegratorNet.FileDialogResult oFileDialogResult;

            List<string> ValidExt = new List<string>(0);
            
            string FilterString = ParseOpenFileDialogFilters(sFileDialogFilters, ref ValidExt);
            if(string.IsNullOrEmpty(FilterString))    
                return ErrStatus.OpenFromDisk;
            
            string ODMAID;
            string LinkPath;

            do
            {
                ODMAID = null;
                LinkPath = null;
                // Set before every dialog so the provider shows the open-from-disk button only
                // when the caller allows it.
                m_pProvider.EnableOpenFromDiskBtn(bEnableOpenFromDisk);
                    oFileDialogResult = m_pProvider.ReferenceSelectToAttach(sDialogTitle,
                        FilterString,sDocumentToHighlightOdmaId, out LinkPath, out ODMAID);

                    // Any result other than ProcessInApplication is returned cast to ErrStatus,
                    // which relies on both enums sharing numeric values.
                    if (oFileDialogResult != PWIntegratorNet.FileDialogResult.ProcessInApplication)
                        return (ErrStatus)oFileDialogResult;
                    // Linking the master to itself is refused unless importing; paths are compared
                    // ignoring case with sMasterWorkDirPath.
                    if (! bIsImport && LinkPath.ToLower() == sMasterWorkDirPath.ToLower())
                    {
                        System.Windows.Forms.MessageBox.Show(Instance.AppWindow,
                            LocalizedStrings.LinkToItselfWarning, LocalizedStrings.GeneralDlgTitle,
                            MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                        continue;
                    }
                        
                else if(!ValidExt.Contains(Path.GetExtension(LinkPath).ToLower()))
                {
                    string MsgText="";
                    // The warning names the kind of selection: import, decal or link.
                    if(bIsImport)
                        MsgText = LocalizedStrings.WrongFileExtMsg;
                    else if(DocType.Decal == doctype)
                        MsgText = LocalizedStrings.WrongDecalExtMsg;
                    else
                        MsgText = LocalizedStrings.WrongLinkExtMsg;
                    System.Windows.Forms.MessageBox.Show(Instance.AppWindow,MsgText, LocalizedStrings.GeneralDlgTitle,
                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    continue;
                }
                else
                    break;

            } while (true);



                // The reference is registered read-only with the ODMAID returned by the dialog.
                oDoc = CreateDSDocument(doctype);
                oDoc.WorkDirFilePath = LinkPath;
                oDoc.DocumentODMAID = ODMAID;
                oDoc.IsReadOnly = true;
                oDoc.IsRemote = true;
                
           

            return ErrStatus.OK;


        }
        /// <summary>
        /// Get resource type by extension
        /// </summary>
        /// <param name="sExtension"></param>
        /// <returns></returns>
        public DocType GetTypeByExtension(string sExtension)
        {
            // The extension is lower-cased, dot included, and run through independent checks; each
            // extension appears in at most one, so their order does not matter. Examples: .RFA
            // gives Family, .dxf gives CADLink, .ifczip gives IFC, .txt gives TextFile, anything
            // else Unknown.
            string sExt = sExtension.ToLower();
            DocType retDocType = DocType.Unknown;

            if (sExt == ".rfa".ToLower())
                retDocType = DocType.Family;
            if (sExt == ".rft".ToLower())
                retDocType = DocType.FamilyTemplate;

            if (sExt == ".rvt".ToLower())
                retDocType = DocType.Project;
            if (sExt == ".rte".ToLower())
                retDocType = DocType.ProjTemplate;

            if (sExt == ".dwg".ToLower() || sExt == ".dxf".ToLower() || sExt == ".dgn".ToLower() ||
                sExt == ".sat".ToLower() || sExt == ".skp".ToLower())
                retDocType = DocType.CADLink;

            if (sExt == ".adsk".ToLower())
                retDocType = DocType.BuildingComp;

            if (sExt == ".ifc".ToLower() || sExt == ".ifcxml".ToLower() || sExt == ".ifczip".ToLower())
                retDocType = DocType.IFC;

            if (sExt == ".bmp".ToLower() || sExt == ".gif".ToLower() || sExt == ".jpeg".ToLower() || sExt == ".png".ToLower() ||
                sExt == ".jpg".ToLower() || sExt == ".tif".ToLower())
                retDocType = DocType.Image;



            if (sExt == ".lin".ToLower())
                retDocType = DocType.LinetypesFile;
            if (sExt == ".pat".ToLower())
                retDocType = DocType.PatternsFile;
            if (sExt == ".adstlib".ToLower())
                retDocType = DocType.LibraryFile;
            if (sExt == ".xml".ToLower())
                retDocType = DocType.GbXML;
            if (sExt == ".txt".ToLower())
                retDocType = DocType.TextFile;
            if (sExt == ".dwf".ToLower() || sExt == ".dwfx".ToLower())
                retDocType = DocType.MarkupLink;

            return retDocType;
        }

        /// <summary>
        /// Get extension(s) accrording to doc type
        /// </summary>
        /// <param name="doctype"></param>
        /// <returns></returns>
        ArrayList GetExtensionsByType(DocType doctype)
        {
            // Lists the lower-case dotted extensions accepted for a type; types without a case,
            // such as Unknown, give an empty list, so no selection can pass the extension check.
            ArrayList alRetVal = new ArrayList(0);
            switch (doctype)
            {
                case DocType.Project:
                    alRetVal.Add(".rvt".ToLower());
                    break;
                case DocType.Family:
                    alRetVal.AddRange(new string[] { ".rfa".ToLower(), ".adsk".ToLower() });
                    break;
                case DocType.ProjTemplate:
                    alRetVal.Add(".rte".ToLower());
                    break;
                case DocType.FamilyTemplate:
                    alRetVal.Add(".rft".ToLower());
                    break;

                case DocType.CADLink:
                    alRetVal.AddRange(new string[] { ".dwg".ToLower(),".dxf".ToLower(),".dgn".ToLower(),".sat".ToLower(),".skp".ToLower()});
                    break;
                case DocType.Image:
                    alRetVal.AddRange(new string[] { ".bmp".ToLower(),".gif".ToLower(),".jpg".ToLower(),".jpeg".ToLower(),".tif".ToLower(),".png".ToLower()});
                    break;
                case DocType.DGNSeed:
                    alRetVal.Add(".dgn");
                    break;
                case DocType.ExportLayers:
                    alRetVal.Add(".txt");
                    break;
                case DocType.TextFile:
                    alRetVal.Add(".txt");
                    break;
                case DocType.LinetypesFile:
                    alRetVal.Add(".lin");
                    break;
                case DocType.PatternsFile:
                    alRetVal.Add(".pat");
                    break;
                case DocType.LibraryFile:
                    alRetVal.Add(".adstlib");
                    break;
                case DocType.ImportView2D:
                    alRetVal.AddRange(new string[] { ".rvt".ToLower(), ".adsk".ToLower() });
                    break;
                case DocType.GbXML:
                    alRetVal.Add(".xml");
                    break;
                case DocType.BuildingComp:
                    alRetVal.Add(".adsk");
                    break;
                case DocType.IFC:
                    alRetVal.Add(".ifc");
                    break;
                case DocType.ImportIFC:
                    alRetVal.Add(".txt");
                    break;

            }

            return alRetVal;

        }

        DocType GetReferenceTypeByFileName(string sFilename)
        {
            // Case-sensitive: only a lower-case .rvt extension gives RVTLink, anything else gives
            // CADLink.
            if (Path.GetExtension(sFilename) == ".rvt")
                return DocType.RVTLink;
            else
                return DocType.CADLink;
        }


        /// <summary>
        /// Parse filters for save as dialog
        /// Format of output strings:
        ///   .rvt|.adsk|
        ///   Project (.rvt)|*.rvt|Family (.adsk)|*.adsk|
        /// </summary>
        /// <returns></returns>
        bool ParseSaveFileDialogFilters(string sOriginalFileFilters, ref List<string> alDescr, 
            ref List<string> alExt, bool bAllowProjectTemplateExt)
        {
            // Fills parallel lists of extensions and descriptions for the provider's save dialog
            // and returns false when nothing usable is left.
            if (string.IsNullOrEmpty(sOriginalFileFilters))
                return false;

            string[] filtersList = sOriginalFileFilters.Split(
                new char[] { ';' });

            foreach (string filterPart in filtersList)
            {
                if (!string.IsNullOrEmpty(filterPart))
                {
                    // The extension is taken between the last *. and the last comma or, when there
                    // is none, the last closing parenthesis. Traced: Project (*.rvt) has *. at 9
                    // and ) at 14, giving .rvt; the description is cut right after the first .rvt
                    // and closed again, giving Project (*.rvt).
                    int iFirstPoint = filterPart.LastIndexOf("*.");
                    int iComma = filterPart.LastIndexOf(',');
                    if (-1 == iComma)//create mode - we have only one extention
                        iComma = filterPart.LastIndexOf(')');
                    string sExtension = filterPart.Substring(iFirstPoint + 1, iComma - iFirstPoint - 1);
                    sExtension = sExtension.Trim().ToLower();
                    // *.* entries are skipped, and .rte too unless bAllowProjectTemplateExt is
                    // set, which SaveAsDialog does only for non-workshared documents.
                    if (".*" == sExtension)//no create mode supported
                            continue;
                    //NOTE: we don't want to create project templates
                    if((".rte"==sExtension)&&(!bAllowProjectTemplateExt))
                        continue;
                    alExt.Add(sExtension);
                    int iExtTextInDescription = filterPart.IndexOf(sExtension);
                    string description=filterPart;
                    if (-1 != iExtTextInDescription)
                    {//occurences found
                        description = filterPart.Remove(iExtTextInDescription + sExtension.Length) + ")";
                    }
                    alDescr.Add(description);

                }
            }
            // At least one entry must survive for the dialog to be offered.
            if (alExt.Count == 0 || alDescr.Count == 0)
                return false;

            // Exactly two entries with the same extension collapse into the first, leaving a
            // single file type.
            if (2 == alExt.Count && alExt[0].ToLower().Equals(alExt[1].ToLower()))
            {//it's time to make this PW dialog lighter - click acception and
                //create default file type consistently
                alExt.RemoveAt(1);
                alDescr.RemoveAt(1);
            }
            return true;

        }

        /// <summary>
        /// Perform Save as
        /// </summary>
        /// <param name="oRetDoc"></param>
        /// <returns></returns>
        public ErrStatus SaveAsDialog(ref DsDocument oRetDoc, string sCurrentFilePath, bool bIsWorkshared,
            string sDialogTitle, string sFileDialogFilters)
        {
            // Needs a connection and a usable filter; otherwise the caller falls back to disk.
            if (!IsConnected())
                return ErrStatus.OpenFromDisk;

            List<string> sExtList = new List<string>(0);
            List<string> sDescrList = new List<string>(0);
            if (!ParseSaveFileDialogFilters(sFileDialogFilters, ref sDescrList,
                ref sExtList, !bIsWorkshared))
                return ErrStatus.OpenFromDisk;


            // The starting path is the tracked document's working-directory path when it is
            // remote; otherwise only the file name is offered.
            DsDocument oExistingDocument = GetDocumentByAppPath(sCurrentFilePath);
            if (oExistingDocument != null && oExistingDocument.IsRemote)
            {
                sCurrentFilePath = oExistingDocument.WorkDirFilePath;
            }
            if ((oExistingDocument == null) || !oExistingDocument.IsRemote)
            {
                if (!string.IsNullOrEmpty(sCurrentFilePath))
                    sCurrentFilePath = Path.GetFileName(sCurrentFilePath);
            }

            bool bCancelled;
            string sSelectedPath;
            string sSelectedExt;
            long lMaxWSFileLength;
            DocType doctype;
            while (true)
            {

                bCancelled = false;
                sSelectedPath = "";
                // A false result returns Cancel and the cancel flag returns OpenFromDisk. Every
                // rejection below deletes the document the dialog created on the server before
                // asking again.
                if (!m_pProvider.SaveAsDialog(sCurrentFilePath, sExtList.ToArray(), sDescrList.ToArray(),
                    ref sSelectedPath, ref bCancelled))
                    return ErrStatus.Cancel;

                if (bCancelled)
                    return ErrStatus.OpenFromDisk;

                //validate extension  since we can't remove it from file dialog filter
                sSelectedExt = Path.GetExtension(sSelectedPath).ToLower();
                // Names without an extension or starting with a space are refused.
                if (string.IsNullOrEmpty(sSelectedExt)|| Path.GetFileName(sSelectedPath).StartsWith(" "))
                {
                    MessageBox.Show(Instance.AppWindow, LocalizedStrings.InvalidNameWarning, LocalizedStrings.GeneralDlgTitle,
                        MessageBoxButtons.OK, MessageBoxIcon.Error);

                    m_pProvider.DeleteDocument(sSelectedPath);
                    continue;
                }

                if (!sExtList.Contains(sSelectedExt))
                {
                    MessageBox.Show(Instance.AppWindow, LocalizedStrings.WrongFileExtMsg, LocalizedStrings.GeneralDlgTitle,
                        MessageBoxButtons.OK, MessageBoxIcon.Error);

                    m_pProvider.DeleteDocument(sSelectedPath);
                    continue;
                }
                
                // Workshared files must leave room for the permission-file suffix; see
                // CheckWorksharedFileNameLength.
                if(bIsWorkshared)
                {
                    lMaxWSFileLength=0;
                    if(!CheckWorksharedFileNameLength(sSelectedPath, ref lMaxWSFileLength))
                    {
                        MessageBox.Show(Instance.AppWindow, 
                            string.Format(LocalizedStrings.CFCreateError,
                            string.Format(LocalizedStrings.WorksharedFileNameTooLong, lMaxWSFileLength)),
                            LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK,
                            MessageBoxIcon.Error);

                        m_pProvider.DeleteDocument(sSelectedPath);
                        continue;
                    }
                }

                 doctype = GetTypeByExtension(sSelectedExt);

                 // Families may also be refused by CanSaveTypeCatalogFile when their type catalog
                 // would clash on the server.
                 if (DocType.Family != doctype || CanSaveTypeCatalogFile(sCurrentFilePath, sSelectedPath))
                     break;

                m_pProvider.DeleteDocument(sSelectedPath);//ensure it will not exist to not confuse PW
                
           }

            oRetDoc = CreateDSDocument(doctype);
            oRetDoc.WorkDirFilePath = sSelectedPath;
            oRetDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(sSelectedPath);            
            oRetDoc.IsReadOnly = false;
            oRetDoc.IsNew= true;
            oRetDoc.IsRemote = true;
            // The local file at the new app path is deleted so the host writes it from scratch.
            File.Delete(oRetDoc.AppFilePath);

            return ErrStatus.OK;

        }

        /// <summary>
        /// Handle Printing of document specified by path
        /// </summary>
        /// <param name="sAppPath"></param>
        /// <returns></returns>
        public ErrStatus PrintDocument(ref string sAppPath, string sFilters, ref uint lFilterIndex)
        {
            // Works like SaveAsDialog, but lFilterIndex is passed to and from the provider's
            // dialog and sAppPath is replaced with the new document's app path.
            if (!IsConnected())
                return ErrStatus.OpenFromDisk;
#region Copies from SaveAsDialog. Should make it common for both cases .
            List<string> sExtList = new List<string>(0);
            List<string> sDescrList = new List<string>(0);

            char[] charSeparator = new char[] { ';' };
            string[] FilterParts = sFilters.Split(charSeparator);
            foreach (string tmp in FilterParts)
            {
                if (tmp.Length > 0)
                {
                    // Same extraction as ParseSaveFileDialogFilters but without trimming or
                    // lower-casing and without the .rte rule; the lists feed the provider dialog.
                    int nPoint = tmp.LastIndexOf("*.");
                    int nComma = tmp.LastIndexOf(',');
                    if (-1 == nComma)//create mode - we have only one extention
                        nComma = tmp.LastIndexOf(')');
                    string sExt = tmp.Substring(nPoint + 1, nComma - nPoint - 1);
                    if (".*" == sExt)//no create mode supported
                    {
                        continue;
                    }
                    sExtList.Add(sExt);
                    int nExt = tmp.IndexOf(sExt);
                    string update = tmp;
                    if (-1 != nExt)
                    {//occurences found

                        update = tmp.Remove(nExt + sExt.Length) + ")";
                    }
                    sDescrList.Add(update);

                }
            }
            string sSelectedPath;
            string sSelectedExt;
            bool bCancelled;

            //For exporting, the sFilters parameter should have the following format with * indicating which extension is acceptable:
            //"ACIS 4 File (*.sat)|*.sat|AutoCAD 2d Files (*.dwg)|*.dwg|DWF Files (*.dwf)|*.dwf|3ds (*.3ds)|*.3ds|All Supported Solid Files|*.sat;*.bmp;*.dwg; * .dwf; * .skp; * .3ds|"
            //while for printing, sFilters can be:
            //"AutoCAD 2d Files (*.dwg)|*.dwg|DGN (*.dgn)|*.dgn|"
            while (true)
            {
                sSelectedPath = "";
                bCancelled = false;
                if (!m_pProvider.SaveAsDialog(sAppPath, sExtList.ToArray(), sDescrList.ToArray(),
                    ref sSelectedPath, ref bCancelled, ref lFilterIndex))
                    return ErrStatus.Cancel;
                if(bCancelled)
                    return ErrStatus.OpenFromDisk;
                sSelectedExt = Path.GetExtension(sSelectedPath).ToLower();

                if (string.IsNullOrEmpty(sSelectedExt))
                {
                    MessageBox.Show(Instance.AppWindow, LocalizedStrings.InvalidNameWarning, LocalizedStrings.GeneralDlgTitle,
                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation);

                    m_pProvider.DeleteDocument(sSelectedPath);
                    continue;
                }

                // The comparison uses the lower-cased extension, so entries from the filter string
                // must already be lower case to match.
                if (!sExtList.Contains(sSelectedExt))
                {
                    MessageBox.Show(Instance.AppWindow, LocalizedStrings.WrongFileExtMsg, LocalizedStrings.GeneralDlgTitle,
                        MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    m_pProvider.DeleteDocument(sSelectedPath);
                    continue;
                }

                DocType doctype = GetTypeByExtension(sSelectedExt);

                // The document is registered inside the loop only once the choice is valid, and an
                // existing local file at its app path is removed.
                DsDocument oRetDoc = CreateDSDocument(doctype);
                oRetDoc.WorkDirFilePath = sSelectedPath;
                oRetDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(sSelectedPath);
                oRetDoc.IsReadOnly = false;
                oRetDoc.IsNew = true;
                oRetDoc.IsRemote = true;
                sAppPath = oRetDoc.AppFilePath;

                if (File.Exists(oRetDoc.AppFilePath))
                    File.Delete(oRetDoc.AppFilePath);
                return ErrStatus.OK;
            }
#endregion

        }

        #endregion //end/Working with documents in memory

        #region Access/modify to infrastructure

        public string UserName
        {
            get
            {
                // Triggers login and mapping when needed; returns an empty string when that fails.
                if (!IsConnected())
                    return "";
                return m_pProvider.GetUserName();
            }
        }

        /// <summary>
        /// Answers load requests for this assembly with itself, and for the integrator interop with
        /// a copy one directory above this assembly's folder. Example: with this assembly in
        /// X:\addin\bin, the interop is loaded from X:\addin\pwintegrator.Interop.dll. Other names
        /// return null.
        /// </summary>
        private Assembly CurrentDomain_AssemblyResolve(Object sender, ResolveEventArgs args)
        {
            // Check for a match with the assembly name 
            if (GetType().Assembly.GetName().FullName == args.Name ||
                GetType().Assembly.GetName().Name == args.Name)
            {
                // Return our assembly 
                return GetType().Assembly;
            }
            else  if (args.Name.StartsWith(integratorInteropName))
            {
                    //follow the path steps to add-in directory and resolve integrator interop assembly there
            
                string sOneLevelUpDir = Directory.GetParent(Path.GetDirectoryName(GetType().Assembly.Location)).FullName;

                string sIntegratorInteropPath = Path.Combine(sOneLevelUpDir, integratorInteropName+".dll");
                return Assembly.LoadFrom(sIntegratorInteropPath);
            }

            // failed to resolve- return null
            return null;
        }

        /// <summary>
        /// Export local folder with path sLocalPath's contents to PW by destination path of sPWFolderPath
        /// </summary>
        /// <param name="sLocalPath"></param>
        /// <param name="sPWFolderPath"></param>
        /// <returns></returns>
        public bool ExportFolder(string sLocalPath, string sPWFolderPath)
        {
            // Needs a connection; the provider receives the server folder first and the local
            // folder second.
            if (!IsConnected())
                return false;
            return m_pProvider.ImportLocalFolderToPW(sPWFolderPath, sLocalPath);
        }

        /// <summary>
        /// Open folder selection dialog
        /// </summary>
        /// <param name="sFolderODMAID">Returned folder's odmaid. 
        /// Used both to store current value and to receive updated value</param>
        /// <returns></returns>
        public ErrStatus SelectFolder(ref string sFolderODMAID, string sExtraBtnText)
        {
            if (!IsConnected())
                return ErrStatus.OpenFromDisk;
            // sFolderODMAID carries the current folder in and the selected one out; the provider's
            // result is cast to ErrStatus by numeric value.
            return (ErrStatus)m_pProvider.SelectFolder(ref sFolderODMAID, sExtraBtnText);
        }

        /// <summary>
        /// Get folder path by it's odmaid
        /// </summary>
        /// <param name="sFolderODMAID"></param>
        /// <returns></returns>
        public string GetFolderPath(string sFolderODMAID)
        {
            // These folder and document lookups return an empty string when no connection can be
            // made.
            if (!IsConnected())
                return "";
            return m_pProvider.GetFolderPath(sFolderODMAID);
        }

        /// <summary>
        /// Return folder moniker by it's odmaid
        /// </summary>
        /// <param name="sFolderODMAID"></param>
        /// <returns></returns>
        public string GetFolderMoniker(string sFolderODMAID)
        {
            if (!IsConnected())
                return "";
            return m_pProvider.GetFolderMoniker(sFolderODMAID);
        }

        /// <summary>
        /// Return document moniker by it's odmaid
        /// </summary>
        /// <param name="sDocumentODMAID"></param>
        /// <returns></returns>
        public string GetDocumentMoniker(string sDocumentODMAID)
        {
            if (!IsConnected())
                return "";
            return m_pProvider.GetDocumentMoniker(sDocumentODMAID);
        }

        /// <summary>
        /// Returns ODMAID for the document with local path sLocalPath
        /// </summary>
        /// <param name="sLocalPath"></param>
        /// <returns></returns>
        public string GetDocumentODMAID(string sLocalPath)
        {
            // Same pattern, from a local path to an ODMAID; UpdateLocalCopyByAppPath calls it with
            // an app path.
            if (!IsConnected())
                return "";
            return m_pProvider.LocalPathToODMAID(sLocalPath);
        }

        /// <summary>
        /// Create a uniquely named directory inside the temporary folder.
        /// </summary>
        /// <returns>Path of the created directory or empty string</returns>
        public string TempDirectory()
        {


            // Path.GetTempPath ends in a directory separator, so appending a GUID gives a new
            // subfolder. An empty string is returned if the temp folder is missing or the new
            // folder cannot be confirmed.
            string tempDirectory = Path.GetTempPath();

            if (!Directory.Exists(tempDirectory)) return "";

            tempDirectory += Guid.NewGuid().ToString();

            DirectoryInfo tempDir = Directory.CreateDirectory(tempDirectory);

            return tempDir.Exists ? tempDirectory : "";
        }

        /// <summary>
        /// Get temp file path with the extension of the source document file path.
        /// </summary>
        /// <param name="sBaseFilePath"></param>
        /// <returns></returns>
        public string GetTempFilePath(string sBaseFilePath)
        {
            if (string.IsNullOrEmpty(sBaseFilePath))
                return "";

            string sTempFilePath = "";
            try
            {
                // GetTempFileName creates an empty, uniquely named .tmp file; deleting it frees
                // the name, and the returned path keeps that base name with the source extension,
                // e.g. C:\Temp\tmpA1B2.tmp and a .dwg source give C:\Temp\tmpA1B2.dwg. No file
                // exists at the returned path. Any exception gives an empty string.
                sTempFilePath = Path.GetTempFileName();
                File.Delete(sTempFilePath);
            }
            catch (Exception)
            {
                return "";
            }

            return Path.GetDirectoryName(sTempFilePath) + @"\" +
                Path.GetFileNameWithoutExtension(sTempFilePath) +
                Path.GetExtension(sBaseFilePath);
         }

        /// <summary>
        /// This method used for PD opening/closing events handling
        /// </summary>
        /// <param name="sHandledFilePath"></param>
        /// <returns></returns>
        public PermResult HandleBeforeDatFilesModified(string sHandledFilePath)
        {
            // Decides whether a permission file may be opened for change. Without a connection, or
            // outside the mapped drive, the change is allowed and its close ignored.
            if (!m_bIsConnected)
                return PermResult.AllowOpenIgnoreClose;//no mapped in drives, so PD belongs to another PW instance
            /* Check inside of mapped path. We use it to improve performance in large models*/
            if (!IsPathStartsWithMapppedDrive(sHandledFilePath))
            {
                return PermResult.AllowOpenIgnoreClose;
            }

            // Each tracked central file is checked; its backup folder is the folder of its first
            // permission document's app path.
            foreach (DsDocument oCF in m_htDocuments.Values)
            {
                if (DocType.CentralFile == oCF.DocType)
                {//find central file        

                    //check if this is backup dir for central file  
                    string CentralbackUpDir = "";
                    try
                    {
                        CentralbackUpDir = Path.GetDirectoryName((oCF.PermissionDocs[0] as DsDocument).AppFilePath);
                    }
                    catch (Exception)
                    {
                        Logger.WriteError("HandleBeforeDatFilesModified: Failed to obtain backup folder for " + sHandledFilePath);
                        // A central file without permission documents throws above, and the whole
                        // check then allows the change.
                        return PermResult.AllowOpenIgnoreClose;
                    }
                    if (CentralbackUpDir.ToLower() != Path.GetDirectoryName(sHandledFilePath).ToLower())
                        continue;

                    bool bIsRelatedCF = false;
                    foreach (DsDocument oPD in oCF.PermissionDocs)
                    {
                        // A permission document relates when its working-directory file name is
                        // the central file's base name, an underscore and the handled file name.
                        // Example: central C:\pw\d0000001\proj.rvt and handled file abc.dat need a
                        // permission document named proj_abc.dat, the inverse of GetAppPath's
                        // split.
                        if (Path.GetFileName(oPD.WorkDirFilePath).ToLower() == Path.GetFileNameWithoutExtension(oCF.WorkDirFilePath).ToLower()
                                 + "_" + Path.GetFileName(sHandledFilePath).ToLower())
                        {
                            bIsRelatedCF = true;
                            break;
                        }
                    }
                    if (!bIsRelatedCF)
                        return PermResult.AllowOpenIgnoreClose;


                    // DateTime ticks are 100 ns, so the 10000000L margins below suppress repeated
                    // message boxes within one second of the last denial, while the denial itself
                    // is still returned every time.
                    long tickStamp = DateTime.Now.Ticks;
                    // Open in the host: a read-only central file denies the change; a writable one
                    // allows it and asks to be notified of the close.
                    if (oCF.IsOpenInRevit)
                    {
                        if (oCF.IsReadOnly)
                        {
                            Logger.WriteWarning("PD " + sHandledFilePath
                                + " is denied to modify because it is related to read-only CF open in Revit");
                            /* Last permission file access denial time is used to avoid
                            multiple warnings caused by multi-threading access to PD.*/
                            if (tickStamp > oCF.LastPermissionFileCheckoutErrorTime + 10000000L)
                                MessageBox.Show(AppWindow, string.Format(LocalizedStrings.CFReadOnlyError,
                                    Path.GetFileName(oCF.AppFilePath)), LocalizedStrings.GeneralDlgTitle,
                                         MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                            oCF.LastPermissionFileCheckoutErrorTime = DateTime.Now.Ticks;
                            return PermResult.DenyOpen;
                        }
                        else
                        {
                            Logger.WriteWarning("PD " + sHandledFilePath + " related to CF opened in Revit, ignored");
                            return PermResult.AllowOpenNotifyClose;
                        }
                    }
                    else
                    {
                        // Not open in the host: a central file that cannot be updated on the
                        // server denies the change.
                        if (!oCF.IsWritable)
                        {
                            Logger.WriteWarning("PD " + sHandledFilePath
                                + " is denied to modify because it is related to CF which can't be updated on server");
                            /* Last permission file access denial time is used to avoid
                            multiple warnings caused by multi-threading access to PD.*/
                            if (tickStamp > oCF.LastPermissionFileCheckoutErrorTime + 10000000L)
                                MessageBox.Show(AppWindow, string.Format(LocalizedStrings.CFCantBeWrittenError,
                                    Path.GetFileName(oCF.AppFilePath)), LocalizedStrings.GeneralDlgTitle,
                                         MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                            oCF.LastPermissionFileCheckoutErrorTime = DateTime.Now.Ticks;
                            return PermResult.DenyOpen;
                        }

                        // While permission documents are being written or checked no return
                        // happens here, so the scan moves on to the next central file and ends in
                        // allow-and-ignore if none decides.
                        if (oCF.WritingPermissionDocuments == false && !oCF.CheckingPermissionDocuments)
                        {

                            /* Last permission file access time is used to avoid multiple switchs
                                 caused by multi-threading PD access*/
                            oCF.LastPermissionFileAccessTime = DateTime.Now.Ticks;
                            // While a check-in thread is running, the change is allowed with close
                            // notification whether or not the first permission document is already
                            // writable.
                            if (!(oCF.PermissionDocs[0] as DsDocument).IsReadOnly &&
                                oCF.PermissionsCheckinThreadStarted) /* Can be in process of check in*/
                            {
                                Logger.WriteWarning("PD " + sHandledFilePath
                                + " is already checked out");
                                return PermResult.AllowOpenNotifyClose;
                            }
                            else if (oCF.PermissionsCheckinThreadStarted) /* Can be in process of check in*/
                            {
                                Logger.WriteWarning("PD " + sHandledFilePath
                                + " not need to check out because check in thread is in progress");
                                return PermResult.AllowOpenNotifyClose;
                            }
                            else
                            {
                                // Otherwise the permission documents are checked out; success
                                // starts the check-in thread and allows the change, failure denies
                                // it and names the lock owner when the server reports one.
                                ErrStatus lTmp = oCF.CheckoutPermissionDocuments();
                                tickStamp = DateTime.Now.Ticks;
                                if (lTmp == ErrStatus.OK)
                                {
                                    /* Last permission file access time is used to avoid multiple switchs
                                         caused by multi-threading PD access*/
                                    oCF.LastPermissionFileAccessTime = DateTime.Now.Ticks;
                                    oCF.StartPermissionFileCheckInThread();
                                    return PermResult.AllowOpenNotifyClose;
                                }
                                else
                                {
                                    if (tickStamp > oCF.LastPermissionFileCheckoutErrorTime + 10000000L)
                                    {
                                        string serverUserName = oCF.GetPermissionDocumentsOwnerName();
                                        if (String.IsNullOrEmpty(serverUserName))
                                        {
                                            MessageBox.Show(AppWindow, string.Format(LocalizedStrings.UnableCheckoutPermissions,
                                                oCF.AppFilePath), LocalizedStrings.GeneralDlgTitle,
                                                     MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                                        }
                                        else
                                        {
                                            MessageBox.Show(AppWindow, string.Format(LocalizedStrings.UnableCheckoutPermissionsWithUserName,
                                                oCF.AppFilePath, serverUserName), LocalizedStrings.GeneralDlgTitle,
                                                     MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                                        }
                                    }
                                    Logger.WriteWarning("PD " + sHandledFilePath
                                                + " is denied to modify because it is locked on server");
                                    oCF.LastPermissionFileCheckoutErrorTime = DateTime.Now.Ticks;
                                    return PermResult.DenyOpen;
                                }

                            }
                        }
                    }

                }
            }

            return PermResult.AllowOpenIgnoreClose;
        }

        public bool FinishClosingAfterSaveAs()
        {
            return m_pProvider.FinishClosing();
        }

        public string PWInstallPath
        {
            get { return m_pProvider.PWInstallPath; }
        }

        public bool IsUseCaptiveVar()
        {
            return m_pProvider.IsUseCaptive;
        }

        public ErrStatus OpenLink(DsDocument oMasterDoc, string sLocalLinkPath, 
            ulong uiLinkID, bool bReadOnly, ref DsDocument oLinkDoc)
        {
            // Opens a host link as its own document. A tracked document with the same app path is
            // reused unless it is already open in the host, which returns OpenFromDisk.
            oLinkDoc = null;

            //First we will check whether the link was already opened
            foreach (DsDocument oLinkedDoc in m_htDocuments.Values)
            {
                if (oLinkedDoc.AppFilePath.ToLower() == sLocalLinkPath.ToLower())
                {
                    if (oLinkedDoc.IsOpenInRevit)
                        return ErrStatus.OpenFromDisk;

                    oLinkDoc = oLinkedDoc;
                    break;
                }
            }

            // For a local copy, a link still waiting in its local reference set is opened directly
            // as a Project through PrepareFileForOpening; other links are resolved against the
            // central file instead.
            if (DocType.LocalCopy == oMasterDoc.DocType)
            {
                RefInfo oRefInfo = oMasterDoc.GetRefInfoFromLocalRefSetToAdd(uiLinkID);
                if (oRefInfo != null)
                {
                    return PrepareFileForOpening(sLocalLinkPath, DocType.Project, ref oLinkDoc, 
                        true, bReadOnly, false);
                }

                oMasterDoc = oMasterDoc.CentralFile;
            }
            // The link must be one of the master's server references, matched by element ID;
            // otherwise the caller falls back to disk.
            IDictionary<ulong, PWIntegratorNet.PWProvider.ReferenceInformation> oExistingLinks =
                 m_pProvider.GetDocumentReferences(oMasterDoc.DocumentODMAID);

            bool bLinkFound = false;
            //Iterate for existing references and for the one need comparing ID's
            foreach (PWIntegratorNet.PWProvider.ReferenceInformation oLink in oExistingLinks.Values)
	        {
                if (uiLinkID == oLink.ElementID)
                {
                    bLinkFound = true;
                    break;
                }
	        }

            if (!bLinkFound)
                return ErrStatus.OpenFromDisk;

            // RVTLink takes the plain prefix swap of GetWorkDirPath.
            string sLinkWorkDirPath = GetWorkDirPath(sLocalLinkPath, DocType.RVTLink);
            if (String.IsNullOrEmpty(sLinkWorkDirPath))
                return ErrStatus.Fail;

            bool bIsReadOnly = bReadOnly;

           // The provider opens the link in the context of the master and may change bIsReadOnly.
           if (!m_pProvider.OpenLinkAsNewDocument( oMasterDoc.WorkDirFilePath, sLinkWorkDirPath,
                uiLinkID, ref bIsReadOnly))
                return ErrStatus.Fail;

           if (oLinkDoc == null)
           {
               oLinkDoc = CreateDSDocument(DocType.Project);
               oLinkDoc.WorkDirFilePath = sLinkWorkDirPath;
               oLinkDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(sLinkWorkDirPath);
               oLinkDoc.IsRemote = true;
           }

            // Also applied to a reused document, so its flag reflects this latest open.
            oLinkDoc.IsReadOnly = bIsReadOnly;

            return ErrStatus.OK;

 
        }

        public bool CheckWorksharedFileNameLength(string sFilePath, ref long lAllowedMaxFileName)
        {
            // The allowed length is the provider's maximum minus one, minus
            // PermissionFiles.MaxFileNameLength and the one-character underscore. Example: a
            // maximum of 100 with a MaxFileNameLength of 30 gives 99 - 30 - 1 = 68, so names of up
            // to 68 characters pass.
            long lMaxFileName = m_pProvider.GetMaxFileName() - 1; /*one char more than maximum is allowed*/

            // A provider maximum of 1 leaves zero and fails at once, leaving lAllowedMaxFileName
            // unchanged.
            if (0 == lMaxFileName)
            {
                return false;
            }
            lMaxFileName = lMaxFileName - PermissionFiles.MaxFileNameLength - "_".Length;
            lAllowedMaxFileName = lMaxFileName;

            // Only the file name is measured, not its folder.
            if (lMaxFileName < Path.GetFileName(sFilePath).Length)
            {
                return false;
            }

            return true;
        }

        public DsDocument OpenDocumentByAppPath(string sAppPath, DocType doctype, bool bAsReadOnly)
        {
            // Returns null when the path cannot be mapped or the open fails.
            string sWorkDirFilePath = GetWorkDirPath(sAppPath, doctype);
            if (string.IsNullOrEmpty(sWorkDirFilePath))
                return null;

            string sLocalPath = "";
            string sDocumentODMAID = "";
            bool bIsReadOnly = bAsReadOnly;
            bool bCancelled = false;

            bool bOpenResult = false;
            // Decals are initialized as links through InitLink rather than opened, and their
            // read-only flag stays as requested.
            if (DocType.Decal == doctype)
            {
                sDocumentODMAID = m_pProvider.LocalPathToODMAID(sWorkDirFilePath);
                sLocalPath = m_pProvider.InitLink(sDocumentODMAID);
                if (!String.IsNullOrEmpty(sLocalPath))
                    bOpenResult = true;
            }
            else if (bAsReadOnly)
            {
                // Permission files are opened with the provider's permission-file option.
                bOpenResult = OpenDocumentReadOnly(sWorkDirFilePath, ref sLocalPath, ref sDocumentODMAID, DocType.Permission == doctype);

            }
            else
            {//open read-write
                // Write opens are silent; a cancel simply gives null.
                bOpenResult = OpenDocumentReadWrite(sWorkDirFilePath, ref sLocalPath,
                    ref sDocumentODMAID, ref bIsReadOnly, true, ref bCancelled);
            }

            if (bOpenResult)
            {
                DsDocument oDoc = CreateDSDocument(doctype);
                oDoc.WorkDirFilePath = sLocalPath;
                oDoc.DocumentODMAID = sDocumentODMAID;
                oDoc.IsReadOnly = bIsReadOnly;
                oDoc.IsRemote = true;

                return oDoc;
            }

            return null;

        }

        #endregion

        public void ShowHelp(string sHelpTopicName)
        {
            // The help file is looked up under the provider's install path; when missing, an error
            // names the file and nothing opens. Otherwise the topic name plus .html is shown,
            // owned by ApplicationHwnd.
            string sHelpFile = this.PWInstallPath + HelpFileName;
            if (!File.Exists(sHelpFile))
            {
                MessageBox.Show(AppWindow, string.Format(LocalizedStrings.HelpFileNotFound, Path.GetFileName(sHelpFile)),                 
                    LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }
            HtmlHelp(DocStorage.ApplicationHwnd, sHelpFile, HH_DISPLAY_TOPIC, sHelpTopicName + ".html");
        }

        DsDocument GetLocalCopyDoc(DsDocument oWorksharedDoc)
        {            
            // Finds the local copy whose central file is the given document, or whose central file
            // lists it as a permission document; null when there is none.
            foreach (DsDocument oDoc in m_htDocuments.Values)
            {
                if (DocType.LocalCopy == oDoc.DocType)
                {
                    if (oDoc.CentralFile.DocID == oWorksharedDoc.DocID)
                        return oDoc;
                    //check is this shared doc passed while runtime switch only
                    foreach (DsDocument oPermissionDoc in oDoc.CentralFile.PermissionDocs)
                        if (oPermissionDoc.DocID == oWorksharedDoc.DocID)
                            return oDoc;
                }
            }

            return null;
        }

        public bool IsLoggedIn
        {
            get
            {
                // Needs both a recorded login and a working drive mapping.
                if (m_loginWasPerformed&&m_bIsConnected)
                    return true;
                return false;
            }
        }

        void Provider_ServerConnectionLost(object sender, EventArgs e)
        {
            // Clearing both flags makes the next IsConnected log in again; the drive mapping and
            // the cached letter and directory are left in place.
            m_bIsConnected = false;
            m_loginWasPerformed = false;
        }

        bool CanSaveTypeCatalogFile(string sOriginalFamilyPath, string sNewFamilyPath)
        {
            // Without an original path there is no type catalog to carry over.
            if (String.IsNullOrEmpty(sOriginalFamilyPath))
                return true;
            // The type catalog is the .txt beside the family, e.g. P:\a\door.rfa has
            // P:\a\door.txt. Only when it exists is the target's catalog, e.g. P:\b\door2.txt,
            // checked, and an existing server document there refuses the save.
            string sTypeCatalogFilePath = Path.Combine(Path.GetDirectoryName(sOriginalFamilyPath),
                Path.GetFileNameWithoutExtension(sOriginalFamilyPath) + ".txt");

            if (!File.Exists(sTypeCatalogFilePath))
                return true;
            string sTestCatalogFilePath = Path.Combine(Path.GetDirectoryName(sNewFamilyPath),
                Path.GetFileNameWithoutExtension(sNewFamilyPath) + ".txt");
            string sODMAID = m_pProvider.LocalPathToODMAID(sTestCatalogFilePath);
            if (!String.IsNullOrEmpty(sODMAID))
            {
                MessageBox.Show(AppWindow, string.Format(LocalizedStrings.TypeCatalogFileExistsError,
                    Path.GetFileName(sTestCatalogFilePath)), LocalizedStrings.GeneralDlgTitle,
                         MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }

            return true;

        }

        public string PWRegistryKey
        {
	        get
	        { 
		        return m_pProvider.PWRegistryKey;
	        }
        }

        /// <summary>
        /// Perform central's local copy update
        /// </summary>
        /// <param name="sAppFilePath"></param>
        /// <returns></returns>
        public bool UpdateLocalCopyByAppPath(string sAppFilePath)
        {
            // Goes through Instance, which is this singleton, and needs a connection; the
            // refreshed local path is not returned.
            string sODMAID = Instance.GetDocumentODMAID(sAppFilePath);
            if (!String.IsNullOrEmpty(sODMAID))
            {
                string sLocalPath = "";
                return m_pProvider.UpdateLocalCopy(sODMAID, ref sLocalPath, true);                
            }

            return false;
        }

        /// <summary>
        /// Record Revit add-in feature to be transfered to Instance Manager (PW Explorer)
        /// </summary>
        /// <param name="sFeatureCommandID">Feature command id</param>
        /// <param name="sLocalFilePath"></param>
        public void RecordFeature(string sFeatureCommandID, string sLocalFilePath)
        {
            m_pProvider.RecordFeature(sFeatureCommandID, sLocalFilePath);
        }

        /// <summary>
        /// Application key is somewhat like an internal id for the PW providers
        /// When PW client sends a command to a product, it sends the product this key value
        /// </summary>
        public string ApplicationKey
        {
            set
            {
                // Write-only; the key is handed straight to the provider.
                m_pProvider.SetApplicationKey(value);
            }
        }



    }//end of class DocStorage
}//end of namespace DS
