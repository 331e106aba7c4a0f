/*
 * Keeps one process-wide table of DsDocument objects and routes every exchange between the host
 * application and the document server through PWIntegratorNet.PWProvider. Instance builds the
 * object once: it sets up the provider, subscribes to the provider's open, reference-changed and
 * connection-lost events, and loads the configuration. Initialize and Uninitialize repeat or undo
 * that setup and reset the shared state: the document table, ID counter, cached working directory
 * and drive letter, and login flags. Many public entry points first call IsConnected, which logs
 * in once and maps the provider's working directory to a DOS drive letter. They then show a
 * provider dialog, translate paths between working-directory and mapped-drive form with
 * GetWorkDirPath and GetAppPath, and register the result through CreateDSDocument, while provider
 * and per-document events are re-raised as this class's own events with the matching local copy
 * added where one exists.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Text;
using System.Windows.Forms;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Text.RegularExpressions;
using System.IO;
using System.Security;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Threading;
using System.Globalization;

namespace DS
{
	/// <summary>
	/// Class containing common routines for document storage management
	/// </summary>
	public class DocStorage:IDisposable
	{
        /// <summary>
        /// Win32 imports used by the class. QueryDosDevice reads what a drive letter currently maps
        /// to and DefineDosDevice adds or removes that mapping; MapWorkDir, IsPWFile and
        /// PrepareFileForOpening use them. HtmlHelp shows a topic for ShowHelp.
        /// </summary>
        internal static class NativeMethods
        {
            [DllImport("kernel32.dll", CharSet = CharSet.Unicode)]
            internal static extern bool DefineDosDevice(uint dwFlags, string lpDeviceName, string lpTargetPath);
            [DllImport("kernel32.dll", CharSet = CharSet.Unicode)]
            internal static extern int QueryDosDevice(string lpDeviceName, StringBuilder lpTargetPath, int lSize);
            [DllImport("hhctrl.ocx", EntryPoint = "HtmlHelpW", CharSet = CharSet.Unicode)]
            internal static extern int HtmlHelp(IntPtr caller, string file, uint command, string topicname);
        }

        // Releases resources
        public void Dispose()
        {
            // Runs the disposing path and then tells the garbage collector not to finalize this
            // object. Only m_oReinitTimer is released here; provider logout and drive unmapping
            // are left to Uninitialize.
            this.Dispose(true);
            System.GC.SuppressFinalize(this);
        }
        /// <summary>
        /// With disposing true, the one-shot reinit timer is disposed so it can no longer fire
        /// ReinitEventProcessor. With false nothing is touched, since the timer is a managed
        /// object.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if(disposing)
            {
                if (m_oReinitTimer != null)
                {
                    m_oReinitTimer.Dispose();
                }
            }
        }

        /// <summary>
        /// Handler type for OpenDocFromPWEvent. Provider_DDEOpenEvent raises that event with a
        /// fresh DsDocument whose working-directory path, server ID and read-only flag are already
        /// filled in.
        /// </summary>
        public delegate void OpenDocFromPWEventHandler(Object sender, OpenDocFromPWEventArgs e);
		/// <summary>
		/// Event Args class for OpenDocFromPWEvent event
		/// </summary>
		public class OpenDocFromPWEventArgs:System.EventArgs
		{
			/// <summary>
			/// DSDocument is sent via args
			/// </summary>
			public DsDocument	Doc;
			/// <summary>
			/// Constructor
			/// </summary>
			public OpenDocFromPWEventArgs(DsDocument oDoc)
			{
				Doc = oDoc;
			}
		}
		/// <summary>
		/// Event receives when library wants to open document and integrated with PW.
		/// </summary>
		public event OpenDocFromPWEventHandler OpenDocFromPWEvent;

        /// <summary>
        /// Occurs when workshared file changed.
        /// </summary>

        public class WorksharedFileChangedEventArgs : EventArgs
        {
            /// <summary>
            /// The document that reported the change through its own event. LocalCopyDoc is
            /// whatever GetLocalCopyDoc finds for it and stays null when no local copy refers to
            /// it.
            /// </summary>
            public DsDocument ChangedDoc;
            public DsDocument LocalCopyDoc;

            public WorksharedFileChangedEventArgs(DsDocument oChangedDoc, DsDocument oLocalCopyDoc)
            {
                ChangedDoc = oChangedDoc;
                LocalCopyDoc = oLocalCopyDoc;
            }

        }
        /// <summary>
        /// Raised from Document_WorksharedFileChanged, which CreateDSDocument wires to each
        /// document it makes, so subscribers receive changes for all registered documents through
        /// this one event.
        /// </summary>
        public delegate void WorksharedFileChangedEventHandler(Object sender, WorksharedFileChangedEventArgs e);
        public event WorksharedFileChangedEventHandler WorksharedFileChanged;

        /// <summary>
        /// Occurs when workshared file locked or unlocked.
        /// </summary>
        public class WorksharedFileLockedEventArgs : EventArgs
        {
            public DsDocument ChangedDoc;
            public DsDocument LocalCopyDoc;
            /// <summary>
            /// Lock state copied from the document's own event arguments: true when locked, false
            /// when unlocked.
            /// </summary>
            public bool IsLocked;

            public WorksharedFileLockedEventArgs(DsDocument oChangedDoc, DsDocument oLocalCopyDoc, bool bIsLocked)
            {
                ChangedDoc = oChangedDoc;
                LocalCopyDoc = oLocalCopyDoc;
                IsLocked = bIsLocked;
            }

        }

        /// <summary>
        /// Raised from Document_WorksharedFileLocked for any document created through
        /// CreateDSDocument, with the local copy looked up as for WorksharedFileChanged.
        /// </summary>
        public delegate void WorksharedFileLockedEventHandler(Object sender, WorksharedFileLockedEventArgs e);
        public event WorksharedFileLockedEventHandler WorksharedFileLocked;

        /// <summary>
        /// Occurs when references changed in PW.
        /// </summary>
        public class ReferencesChangedEventArgs : EventArgs
        {
            public DsDocument ChangedDoc;
            /// <summary>
            /// Provider_ReferenceChanged always passes true here. UpdatedRefsPath holds the local
            /// paths of the changed references; IDs that resolved to no path are left out, so the
            /// list can be shorter than the provider's.
            /// </summary>
            public bool CalledByServer;
            public List<string> UpdatedRefsPath;
            public DsDocument LocalCopyDoc;

            public ReferencesChangedEventArgs(DsDocument oChangedDoc, bool bCalledByServer, List<string> sUpdatedRefsPath, DsDocument oLocalCopyDoc)
            {
                ChangedDoc = oChangedDoc;
                CalledByServer = bCalledByServer;
                UpdatedRefsPath = sUpdatedRefsPath;
                LocalCopyDoc = oLocalCopyDoc;
            }

        }
        /// <summary>
        /// Provider_ReferenceChanged does all its path resolution only when at least one handler is
        /// attached to this event.
        /// </summary>
        public delegate void ReferencesChangedEventHandler(Object sender, ReferencesChangedEventArgs e);
        public event ReferencesChangedEventHandler ReferencesChanged;

        /// <summary>
        /// Timer callback scheduled by Provider_DDEOpenEvent after a document was opened while
        /// integration stayed disabled. It runs on a thread-pool thread, not on the UI thread.
        /// </summary>
        private void ReinitEventProcessor(object stateInfo)
        {
            // Disable timer
            m_oReinitTimer.Change(Timeout.Infinite, Timeout.Infinite);

            // Full teardown and rebuild of the provider session. Uninitialize(true) closes
            // documents, unmaps the drive if connected and logs out; Initialize(true)
            // re-subscribes and clears the login flags, so the next IsConnected logs in again.
            Uninitialize(true);
            Initialize(true);
        }

		/// <summary>
		/// Set to true after the first successful MapWorkDir(true) in InitWorkDirMapping and never
		/// cleared. The preliminary unmap there therefore runs only until the first mapping
		/// succeeds.
		/// </summary>
		private bool	m_bDriveMapped;
		/// <summary>
		/// Cached connection state read by IsConnected. It is set by Login or InitWorkDirMapping
		/// and cleared by Initialize(true), Uninitialize(true) and Provider_ServerConnectionLost.
		/// </summary>
		private bool	m_bIsConnected;
		/// <summary>
		/// Storage of DS documents
		/// </summary>
		private Hashtable	m_htDocuments;
		/// <summary>
		/// Document ID counter
		/// </summary>
		private long	m_lDocCounter;
		/// <summary>
		/// Main object of interface
		/// </summary>
		internal	PWIntegratorNet.PWProvider	m_pProvider;
		/// <summary>
		/// Path to working directory
		/// </summary>
		private string	m_sWorkDirPath="";
        /// <summary>
        /// Filled lazily by PWCultureCode from the provider and never reset afterwards.
        /// </summary>
        private string m_cultureCode = "";
        /// <summary>
        /// Built once in the constructor from the provider's culture code and also assigned to
        /// LocalizedStrings.Culture, so every localized message follows that culture.
        /// </summary>
        private CultureInfo m_cultureInfo;
		/// <summary>
		/// Becomes true once a login went through, either via Login or via an open request handled
		/// in Provider_DDEOpenEvent. Login does nothing while it is true, and Logout only logs out
		/// when it is true.
		/// </summary>
		private	bool	m_loginWasPerformed;
        /// <summary>
        /// Cache behind MappedDriveLetter, holding a drive specifier such as "X:" without a
        /// trailing backslash; Initialize and Uninitialize clear it. IsPWFile and
        /// PrepareFileForOpening read the field directly, so they see an empty value until the
        /// property has been read once.
        /// </summary>
        private string m_sMappedDriveLetter = "";
        /// <summary>
        /// Maps a lower-case extension to a localized filter description; GetOpenDialogFilterByPath
        /// uses it to build a single-type filter when a link is replaced. An extension missing here
        /// yields an empty filter, and SelectLinkToReplace then returns Cancel.
        /// </summary>
        private Hashtable m_htFileExtensions = new Hashtable()
        {
            {".rvt", LocalizedStrings.RVTExt},
            {".dwg", LocalizedStrings.DWGExt},
            {".dxf", LocalizedStrings.DXFExt},
            {".dgn", LocalizedStrings.DGNExt},
            {".sat", LocalizedStrings.SATExt},
            {".skp", LocalizedStrings.SKPExt}, 
            {".dwf", LocalizedStrings.DWFExt},
            {".dwfx", LocalizedStrings.DWFxExt},
            {".bmp", LocalizedStrings.BitmapFilesExt},
            {".jpg", LocalizedStrings.JPGExt},
            {".jpeg", LocalizedStrings.JPEGExt},
            {".png", LocalizedStrings.PNGExt},
            {".tif", LocalizedStrings.TIFFExt},
            {".ifc", LocalizedStrings.IFCDescr}, 
            {".ifczip", LocalizedStrings.IFCZipDescr}, 
            {".ifcxml", LocalizedStrings.IFCXMLDescr},
            {".pdf", LocalizedStrings.PDFExt},
            {".3dm", LocalizedStrings.RhinoExt} 
        };

		/// <summary>
		/// Private, so only Instance creates the object. ApplicationHwnd must be set before the
		/// first Instance read because it is handed to the provider here. Any exception during
		/// setup is only traced, so the object is still returned in whatever state it reached.
		/// </summary>
		private DocStorage()
		{
            // If pwintegrator.Interop.dll is not found in Autodesk folder, try to find it in any other folder of Revit main installation folder.
            AppDomain.CurrentDomain.ReflectionOnlyAssemblyResolve += new ResolveEventHandler(CurrentDomain_AssemblyResolve);
            // Both resolve hooks are attached only while the object is being built, so
            // CurrentDomain_AssemblyResolve can locate the interop assembly that creating the
            // provider needs.
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(CurrentDomain_AssemblyResolve);
            try
			{
				m_htDocuments = new Hashtable();
				// The provider is created before the delegates below. The delegates are kept in
				// fields so that Initialize and Uninitialize add and remove exactly the same
				// instances.
				m_pProvider = new PWIntegratorNet.PWProvider("PW Revit", ApplicationHwnd);
                m_DDEOpenDelegate = new PWIntegratorNet.PWProvider.DDEOpenEventHandler(Provider_DDEOpenEvent);
                m_ReferenceChangedDelegate = new PWIntegratorNet.PWProvider.ReferenceChangedEventHandler(Provider_ReferenceChanged);
                m_ServerConnectionLostDelegate = new PWIntegratorNet.PWProvider.ConnectionLostEventHandler(Provider_ServerConnectionLost);
                m_oReinitTimerDelegate = new TimerCallback(ReinitEventProcessor);
                // Created stopped, with infinite due time and period. Only Provider_DDEOpenEvent
                // starts it, and ReinitEventProcessor stops it again.
                m_oReinitTimer = new System.Threading.Timer(m_oReinitTimerDelegate, null, Timeout.Infinite, Timeout.Infinite);
                Configuration.Load();
                // The culture is set up after the provider exists because the culture code comes
                // from the provider.
                m_cultureInfo = new CultureInfo(m_pProvider.CurrentWinCultureCode);
                LocalizedStrings.Culture = m_cultureInfo;
                // A failed Initialize is turned into an exception only so that it reaches the
                // trace in the catch below; the constructor itself never rethrows.
                if (!Initialize(true))
                {
                    throw new ApplicationException("Unable to intialize document storage");
                }
            }
            catch (Exception ex)
            {
                // Provider or configuration failures end here, possibly leaving later fields such
                // as m_cultureInfo unset.
                Trace.WriteLine("Document storage initialization failed:" + ex.Message.ToString() + " " + ex.StackTrace.ToString());
            }
            // Removing a newly built delegate works because delegates compare equal when they wrap
            // the same method on the same target.
            AppDomain.CurrentDomain.ReflectionOnlyAssemblyResolve -= new ResolveEventHandler(CurrentDomain_AssemblyResolve);
            AppDomain.CurrentDomain.AssemblyResolve -= new ResolveEventHandler(CurrentDomain_AssemblyResolve);
		}

        /// <summary>
        /// Starts the provider session and wires the three provider events; if the provider fails
        /// to initialize, it returns false without subscribing. It must be paired with
        /// Uninitialize, since each successful call adds the handlers once more. The login argument
        /// only decides whether the connection and login flags are reset.
        /// </summary>
        public bool Initialize(bool login = true)
        {
            if (!m_pProvider.Initialize())
            {
                return false;
            }
            // The handlers stored by the constructor are reused so that Uninitialize can detach
            // them by reference.
            m_pProvider.OpenFromPWEEvent += m_DDEOpenDelegate;
            m_pProvider.ReferenceChanged += m_ReferenceChangedDelegate;
            m_pProvider.ServerConnectionLost += m_ServerConnectionLostDelegate;
            // All cached values are reset, so documents, IDs, working directory and drive letter
            // are rebuilt from the provider afterwards. Document IDs start again from 1.
            m_htDocuments.Clear();
            m_sWorkDirPath = "";
            m_lDocCounter = 0;
            m_sMappedDriveLetter = "";
            if (login)
            {
                // With login requested, the connection flags are cleared so that the next
                // IsConnected goes through Login and maps the drive again.
                m_pProvider.DisableDSSwitchOnRelogin = true;
                m_bIsConnected = false;
                m_loginWasPerformed = false;
            }
            return true;
        }

        /// <summary>
        /// Undoes Initialize. It detaches the handlers, checks in open documents through CloseAll,
        /// unmaps the drive and stops the DDE server; with logout it also ends the provider
        /// session. It always returns true.
        /// </summary>
        public bool Uninitialize(bool logout = true)
        {
            // Handlers are detached first so that no provider event reaches this object while
            // documents are being closed.
            m_pProvider.OpenFromPWEEvent -= m_DDEOpenDelegate;
            m_pProvider.ReferenceChanged -= m_ReferenceChangedDelegate;
            m_pProvider.ServerConnectionLost -= m_ServerConnectionLostDelegate;
            // CloseAll can block on central files and show check-in error boxes, so this call can
            // take time when documents are open.
            CloseAll();
            // Unmapping is tried only when a connection was established, since only then was the
            // drive mapped in this session.
            if (m_bIsConnected)
            {
                UnmapWorkDir();
            }
            m_sWorkDirPath = "";
            m_lDocCounter = 0;
            m_sMappedDriveLetter = "";
            m_htDocuments.Clear();
            m_pProvider.StopDDEServer();
            // Without logout, m_bIsConnected and m_loginWasPerformed keep their values and the
            // provider session stays open.
            if (logout)
            {
                m_pProvider.DisableDSSwitchOnRelogin = false;
                m_pProvider.Logout("");
                m_pProvider.Uninitialize();
                m_bIsConnected = false;
                m_loginWasPerformed = false;
            }
            return true;
        }
        
        /// <summary>
        /// Unmaps working directory.
        /// </summary>
        private void UnmapWorkDir()
        {
            bool bExistsRevit = false;
            // by name: under Mono, ProcessName of a process that exits while the list is read throws (GetProcessesByName skips it)
            Process[] processes = Process.GetProcessesByName("revit");
            // Looks for a running process with the name given to GetProcessesByName, leaving out
            // the current process by comparing process IDs.
            foreach (Process p in processes)
            {
                // Any matching process other than this one stops the search, and the drive mapping
                // is then kept for it.
                if (p.Id != Process.GetCurrentProcess().Id)
                {
                    bExistsRevit = true;
                    break;
                }
            }
            // The mapping is a DOS device definition shared with other processes, so it is removed
            // only when no other matching process was found.
            if (!bExistsRevit)
            {
                MapWorkDir(false);
            }
        }

        /// <summary>
        /// Re-raises a provider reference change as ReferencesChanged. It converts each updated
        /// reference ID to a local path, finds the master document by its working-directory path,
        /// and adds the master's local copy when one exists.
        /// </summary>
        private void Provider_ReferenceChanged(object sender, PWIntegratorNet.PWProvider.ReferenceChangedEventArgs e)
        {
            using (new Logger())
            {
                if (ReferencesChanged != null)
                {
                    List<string> paths = new List<string>(0);
                    foreach (string i in e.UpdatedRefsList)
                    {
                        // IDs that resolve to a null or empty path are skipped.
                        string sPath = m_pProvider.ODMAIDToLocalPath(i);
                        if (!string.IsNullOrEmpty(sPath))
                        {
                            paths.Add(sPath);
                        }
                    }
                    // The master is matched by working-directory path, ignoring case. When it is
                    // not registered, the event is still raised, with null documents.
                    DsDocument oChangedDoc = GetDocumentByWorkDir(e.MasterPath);
                    DsDocument oLocalCopyDoc = null;
                    if (oChangedDoc != null)
                    {
                        oLocalCopyDoc = GetLocalCopyDoc(oChangedDoc);
                    }
                    ReferencesChanged(this, new ReferencesChangedEventArgs(oChangedDoc, true, paths, oLocalCopyDoc));
                }
            }
        }
        // If this event is defined, we can call the event for ribbon state update
        public event EventHandler ValidateRibbonStateEvent;
        /// <summary>
        /// Raises ValidateRibbonStateEvent synchronously with null event arguments, so handlers
        /// must not read them.
        /// </summary>
        public void ValidateRibbonState()
        {
            ValidateRibbonStateEvent(this, null);
        }
        /// <summary>
        /// Repeats the provider's read-write open until it returns a non-empty local path or the
        /// user answers anything but Retry. The result is the local path, or an empty string once
        /// the user gives up. bIsReadOnly and bCancelled go straight to the provider and come back
        /// with its last values.
        /// </summary>
        public string OpenDocumentReadWriteWithRetry(string odmaid, ref bool bIsReadOnly, bool bSilent, ref bool bCancelled, bool forceWriteOpen)
        {
            using (new Logger())
            {
                string sWorkDirPath = "";
                // The message is chosen from bIsReadOnly as it is on entry, before the provider
                // can change it: copy-out wording for read-only, check-out wording otherwise.
                string sMessage = bIsReadOnly ? LocalizedStrings.CannotCopyOutDocumentWithRetry
                    : LocalizedStrings.CannotCheckOutDocumentWithRetry;
                do
                {
                    // The provider call is always made in silent mode; the retry prompt below is
                    // the only dialog shown.
                    sWorkDirPath = m_pProvider.OpenDocumentReadWrite(odmaid, ref bIsReadOnly, true, ref bCancelled, forceWriteOpen);
                    if ("" == sWorkDirPath)
                    {
                        // Only an empty path brings up the prompt. Cancel ends the loop, and the
                        // empty string is returned.
                        if (DialogResult.Retry != MessageBox.Show(DocStorage.Instance.AppWindow, sMessage, LocalizedStrings.GeneralDlgTitle,
                            MessageBoxButtons.RetryCancel, MessageBoxIcon.Question))
                        {
                            break;
                        }
                    }
                } while ("" == sWorkDirPath);
                return sWorkDirPath;
            }
        }
		/// <summary>
		/// Event handler receives DDE messages
		/// </summary>
		/// <param name="sender">Event sender</param>
		/// <param name="e">event arguments</param>
		private void Provider_DDEOpenEvent(object sender, PWIntegratorNet.PWProvider.OpenEventArgs e)
		{
            // Handles an open request that reaches the host through the provider. It decides
            // read-only versus read-write, makes sure the drive is mapped, creates an unattached
            // DsDocument and hands it to OpenDocFromPWEvent subscribers. When integration is off
            // and the user keeps it off, the file is opened directly through the provider and the
            // session is rebuilt a second later.
            using (new Logger())
            {
                bool isReadOnly = false;
                bool cancelled = false;
                string localPath = "";
                // IntegrationEnabled is the inverse of the provider's DMSOFF flag. Answering Yes
                // turns integration on and continues with the normal path below.
                if (!IntegrationEnabled)
                {
                    DialogResult res = MessageBox.Show(DocStorage.Instance.AppWindow, LocalizedStrings.IntegrationDisabledQuestion, LocalizedStrings.GeneralDlgTitle,
                        MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                    if (DialogResult.No == res)
                    {
                        // && binds tighter than ||. So read-write is used when the request
                        // explicitly asks for write access, or when it says nothing and the
                        // document is out to the current user; otherwise the file is copied out
                        // read-only.
                        if (e.ReadOnly.HasValue && e.ReadOnly == false || !e.ReadOnly.HasValue && m_pProvider.IsOutToMe(e.OdmaID))
                        {
                            localPath = OpenDocumentReadWriteWithRetry(e.OdmaID, ref isReadOnly, true, ref cancelled, true);
                        }
                        else
                        {
                            localPath = m_pProvider.OpenDocumentReadonly(e.OdmaID, false);
                        }
                        if (!string.IsNullOrEmpty(localPath))
                        {
                            // The provider's record of the opened document is closed right away,
                            // leaving no DsDocument behind for it.
                            m_pProvider.CloseDocument(m_pProvider.ODMAIDToLocalPath(e.OdmaID));
                        }
                        // Timer.Change takes milliseconds, so ReinitEventProcessor runs once,
                        // about one second later, after this handler has returned.
                        m_oReinitTimer.Change(REINIT_DELAY_TICKS, Timeout.Infinite);
                        return;
                    }
                    else
                    {
                        IntegrationEnabled = true;
                    }
                }
                if (!m_bIsConnected)
                {
                    // A request can arrive before any login in this process. Here only the drive
                    // mapping is set up, and its success marks the session as connected.
                    m_bIsConnected = InitWorkDirMapping();
                    if (!m_bIsConnected)
                    {
                        if (e.ReadOnly.HasValue && e.ReadOnly == false || !e.ReadOnly.HasValue && m_pProvider.IsOutToMe(e.OdmaID))
                        {
                            localPath = OpenDocumentReadWriteWithRetry(e.OdmaID, ref isReadOnly, true, ref cancelled, true);
                        }
                        else
                        {
                            m_pProvider.OpenDocumentReadonly(e.OdmaID, false);
                        }
                        // When mapping fails, the file is still opened the same way, then closed
                        // again unless the read-write attempt was cancelled, and the provider
                        // session is logged out.
                        if (!cancelled)
                        {
                            m_pProvider.CloseDocument(m_pProvider.ODMAIDToLocalPath(e.OdmaID));
                        }
                        m_pProvider.Logout("");
                        return;
                    }
                }
                // From here on the session counts as logged in, so Logout really ends it and Login
                // will not repeat it.
                m_loginWasPerformed = true;
                // An explicit flag in the request wins; without one, anything not out to the
                // current user opens read-only.
                if (e.ReadOnly.HasValue)
                {
                    isReadOnly = e.ReadOnly == true;
                }
                else
                {
                    isReadOnly = !m_pProvider.IsOutToMe(e.OdmaID);
                }

                // The local path is looked up only once the connection exists. An empty result
                // ends the handler without raising any event.
                localPath = m_pProvider.ODMAIDToLocalPath(e.OdmaID);
                if (string.IsNullOrEmpty(localPath))
                {
                    return;
                }
                // The type comes from the lower-cased extension, for example ".RVT" becomes ".rvt"
                // and then DocType.Project. An unknown extension gives DocType.Unknown, but a
                // document is still created and registered.
                DsDocument oDoc = CreateDSDocument(GetTypeByExtension(Path.GetExtension(localPath).ToLower()));
                oDoc.WorkDirFilePath = localPath;
                oDoc.DocumentODMAID = e.OdmaID;
                oDoc.IsReadOnly = isReadOnly;
                oDoc.IsRemote = true;
                // Opening the file in the host is left to the event's subscribers. The DsDocument
                // is already in m_htDocuments at this point.
                OpenDocFromPWEvent(this, new OpenDocFromPWEventArgs(oDoc));
            }
		}

        /// <summary>
        /// Owner window for all message boxes here. Login also passes its Handle to the provider,
        /// so it must be set before the first IsConnected.
        /// </summary>
        public IWin32Window AppWindow
        {
            get { return m_AppWindow; }
            set { m_AppWindow = value; }
        }

        //*************************************************************************
        //  Property: PWCulture
        //
        /// <summary>
        ///     Gets the culture set for PW.
        /// </summary>
        /// 
        /// <value>
        ///     The culture as a CultureInfo object.
        /// </value>
        //*************************************************************************

        public CultureInfo PWCulture
        {
            get { return m_cultureInfo; }
        }

        /// <summary>
        /// Returns the cached code and asks the provider only while the cache is empty, so an empty
        /// answer is requested again on the next read.
        /// </summary>
        public string PWCultureCode
        {
            get
            {
                if (string.IsNullOrEmpty(m_cultureCode))
                {
                    m_cultureCode = m_pProvider.CurrentWinCultureCode;
                }
                return m_cultureCode;
            }
        }

        /// <summary>
        /// Maps the provider's DMSOFF switch, where true here means integration is on; setting the
        /// property writes straight through to the provider.
        /// </summary>
        public bool IntegrationEnabled
        {
            get { return !m_pProvider.DMSOFF; }
            set { m_pProvider.DMSOFF = !value; }
        }

        /// <summary>
        /// Provider-wide off switch, read-only, kept separate from the per-session flag behind
        /// IntegrationEnabled.
        /// </summary>
        public bool GeneralDMSOFF
        {
            get { return m_pProvider.GeneralDMSOFF; }
        }

		/// <summary>
		/// Returns number of documents
		/// </summary>
		public int	DocumentCount
		{
			get{return m_htDocuments.Count;}
		}

        /// <summary>
        /// Delete DS document from hash table
        /// </summary>
        /// <param name="oDoc"></param>
		public void DeleteDocument(DsDocument oDoc)
		{
			// The entry is removed even when the document was not disposed; the warning is the
			// only trace of that.
			if(!oDoc.Disposed)
			{
				Logger.WriteWarning("Not disposed document removed from storage");
			}
			// Keys are the boxed long IDs assigned by CreateDSDocument. A document that is not
			// registered is ignored.
			if( m_htDocuments.Contains(oDoc.DocID) )
			{
				m_htDocuments.Remove(oDoc.DocID);
			}
		}


        /// <summary>
        /// Delete DS document from hash table and delete it from vault
        /// </summary>
        /// <param name="oDoc"></param>
        public void DeleteDocumentFromServer(DsDocument oDoc)
        {
            using (new Logger())
            {
                // Documents that are not in the table are skipped entirely, including their
                // permission documents.
                if (m_htDocuments.Contains(oDoc.DocID))
                {
                    // Permission documents are deleted from the server first, through this same
                    // method, before their owner.
                    foreach (DsDocument oPermitDoc in oDoc.PermissionDocs)
                    {
                        DeleteDocumentFromServer(oPermitDoc);
                    }
                    // Cleared after the loop because each recursive call clears only its own
                    // permission list.
                    oDoc.PermissionDocs.Clear();
                    // The server deletion happens before the table entry is removed, so lookups
                    // can still find the document while DeleteFromServer runs.
                    oDoc.DeleteFromServer();
                    m_htDocuments.Remove(oDoc.DocID);
                }
            }
        }

		/// <summary>
		/// Close document with defined ID
		/// </summary>
		/// <param name="oAppID"></param>
		public void CloseDocument(IntPtr oAppID )
		{
			DsDocument	oDoc;

			// Linear search by window handle; when nothing matches, nothing is closed.
			oDoc=GetDocumentByAppID(oAppID);
			if(oDoc!=null)
			{
				oDoc.Close();
			}
		}
		/// <summary>
		/// Check if path in working directory
		/// </summary>
		/// <param name="sPath"></param>
		/// <returns></returns>
		public bool	IsPathStartsWithMapppedDrive( string sPath )
		{
			// Case-insensitive prefix test against the mapped letter. An empty letter makes every
			// path match, because every string starts with "".
			return sPath.ToLower().StartsWith( MappedDriveLetter.ToLower() );
		}

		/// <summary>
		/// Check if file on network drive exists
		/// </summary>
		/// <param name="sLocalPath"></param>
		/// <returns></returns>
		public bool	IsDocumentExists( string sLocalPath )
		{
			// Existence is decided by the provider for the given local path, not by the local file
			// system.
			return m_pProvider.IsDocumentExists( sLocalPath );
		}

		/// <summary>
		/// Get letter of local disk mapped to working directory
		/// </summary>
		private string	MappedDriveLetter
		{
			get
			{
				// The data-source attribute is asked for again on every read as long as both it
				// and the configuration give an empty string.
				if (m_sMappedDriveLetter=="")
				{
					// The letter is read from the data source as attribute 1 under
					// PWRevitConst.PWRevitGUID; the configuration value is the fallback.
					m_sMappedDriveLetter = m_pProvider.GetDataSourceStringAttribute( PWRevitConst.PWRevitGUID, 1 );
                    if (m_sMappedDriveLetter == "")
                    {
                        Logger.WriteTrace("Mapping letter is not specified in database");
                        m_sMappedDriveLetter = Configuration.MappedDriveLetter;
                        Logger.WriteTrace("Using mapping letter:" + m_sMappedDriveLetter);
                    }
				}
				// Stays cached until Initialize or Uninitialize clears m_sMappedDriveLetter.
				return m_sMappedDriveLetter;
			}
		}
		/// <summary>
		/// Returnm working directory path
		/// </summary>
		public string	WorkingDirectory
		{
			get
			{
				// Check DLL initialization
				if( m_sWorkDirPath == "" )
				{
					// Store working folder 
					string	sWorkDir = "";
					sWorkDir = m_pProvider.GetWorkingDirectory();
					// Only a non-empty answer is cached, so an empty answer from the provider is
					// requested again on the next read. InitWorkDirMapping clears this cache when
					// mapping fails.
					if(sWorkDir != "" )
					{
						m_sWorkDirPath = sWorkDir;
					}
				}
				return(m_sWorkDirPath);
			}
		}
		/// <summary>
		/// Singleton access method
		/// </summary>
		public static DocStorage Instance
		{
			// Lazy singleton: the first read builds the object and later reads return it.
			// Exceptions are swallowed here, so a failed first build leaves m_oInstance null and
			// the next read tries again.
			get
			{
                try
                {
                    if(m_oInstance == null)
                    {
                        m_oInstance = new DocStorage();
                    }
                }
                catch (Exception)
                {
                }
                return m_oInstance;
            }
		}

		/// <summary>
		/// Close docs without saving
		/// </summary>
		public void	CloseAll()
		{
            // Checks in every writable remote document that is neither a permission document nor a
            // central file, and waits for central files to be disposed elsewhere. It then empties
            // the table without disposing anything itself.
            using (new Logger())
            {
                // Iterates over a copy of the values, so the loop is unaffected if calls inside it
                // add or remove table entries.
                foreach (DsDocument oDoc in new ArrayList(m_htDocuments.Values))
                {
                    // Read-only documents, local documents and permission documents need no
                    // check-in here.
                    if (!oDoc.IsReadOnly && oDoc.IsRemote && oDoc.DocType != DocType.Permission)
                    {
                        if (oDoc.DocType == DocType.CentralFile)
                        {
                            // Central files are not checked in here. The calling thread keeps
                            // waiting until the document reports Disposed, which has to happen on
                            // another thread.
                            while (!oDoc.Disposed)
                            {
                                // Blocks the current thread for up to half a second before the
                                // Disposed flag is read again.
                                System.Threading.Thread.CurrentThread.Join(500);
                            }
                        }
                        else
                        {
                            // Any status other than OK shows a message naming the document's
                            // application path; the loop then continues with the next document.
                            ErrStatus status = oDoc.CheckIn(false, false, true, false);
                            // Show error message only if non-silent error returned.
                            if (status != ErrStatus.OK)
                            {
                                MessageBox.Show(DocStorage.Instance.AppWindow, string.Format(LocalizedStrings.CheckinError, oDoc.AppFilePath), LocalizedStrings.GeneralDlgTitle);
                            }
                        }
                    }
                }
                // Entries are cleared without going through DeleteDocument, so no disposal
                // warnings are logged for them.
                m_htDocuments.Clear();
            }
		}
		/// <summary>
		/// Logout current user
		/// </summary>
		public	bool	Logout()
		{
            using (new Logger())
            {
                // Only a session that this object saw logging in is logged out; otherwise true is
                // returned without contacting the provider.
                if (m_loginWasPerformed)
                {
                    return m_pProvider.Logout("");
                }
                return true;
            }
		}
		/// <summary>
		/// Converts working directory path into application path with 
		/// Map letter
		/// </summary>
		/// <param name="sWorkDirPath"></param>
		/// <returns>Path to located file in application</returns>
		public string	GetAppPath( string sWorkDirPath, DocType doctype )
		{
            // Turns a working-directory path into the mapped-drive path the host sees: it cuts the
            // WorkingDirectory prefix by length and prepends the drive letter, so sWorkDirPath
            // must start with WorkingDirectory. Permission files also move into a
            // "<prefix>_backup" folder, and GetWorkDirPath reverses both steps.
            string sAppPath = "";
            if (sWorkDirPath == "" )
                return sAppPath;
			// Check if path points to permission file.
            if (doctype == DocType.Permission)
            {
                // Example: with WorkingDirectory "C:\work" and letter "X:",
                // "C:\work\dms00001\Proj_users.dat" becomes "X:\dms00001\Proj_users.dat" before
                // the file name is split.
                sAppPath = MappedDriveLetter + sWorkDirPath.Remove(0, WorkingDirectory.Length); //just change the drive letter
                // Modify file name to remove backup_ from the path.
                string sFileName = Path.GetFileName(sAppPath);
                // Everything up to and including the last underscore names the folder, so
                // "Proj_users.dat" gives "Proj_backup\".
                string sFolderName = sFileName.Substring(0, sFileName.LastIndexOf("_") + 1) + "backup\\";
                sFileName = sFileName.Substring(sFileName.LastIndexOf("_") + 1, sFileName.Length - sFileName.LastIndexOf("_") - 1);
                sAppPath = Path.GetDirectoryName(sAppPath) + "\\" + sFolderName + sFileName;
            }
            else
            {
                // Other files only swap the prefix, for example "C:\work\dms00001\a.rvt" becomes
                // "X:\dms00001\a.rvt".
                sAppPath = MappedDriveLetter + sWorkDirPath.Remove(0, WorkingDirectory.Length); //just change the drive letter
            }
			return sAppPath;
        }

        /// <summary>
        /// Convert path to revit file and convert working directory path into application path with 
        /// mapped letter
        /// </summary>
        /// <param name="sWorkDirPath"></param>
        /// <returns>Path to located file in application</returns>
        public string GetWorkDirPath(string sAppPath, DocType doctype)
        {
            // Inverse of GetAppPath: it cuts the drive letter by length and prepends
            // WorkingDirectory, so sAppPath must start with the mapped letter. An empty input
            // gives an empty result.
            string sWorkDirPath = "";
            if (sAppPath == "")
                return sWorkDirPath;
            // Check if apth points to permission file.
            if (doctype == DocType.Permission)
            {
                sWorkDirPath = WorkingDirectory + sAppPath.Remove(0, MappedDriveLetter.Length); //just change the drive letter
                // Modify file name to remove backup_ from the path.
                string sFolderName = Path.GetDirectoryName(sWorkDirPath);
                // Keeping everything before "_backup" plus one character keeps the underscore:
                // "C:\work\dms00001\Proj_" plus "users.dat" gives
                // "C:\work\dms00001\Proj_users.dat". Without "_backup" in the folder, LastIndexOf
                // returns -1, so the result is only the file name.
                sWorkDirPath = sFolderName.Substring(0, sFolderName.LastIndexOf("_backup") + 1) + Path.GetFileName(sWorkDirPath);
            }
            else
            {
                // The same prefix swap as GetAppPath, in reverse: "X:\dms00001\a.rvt" becomes
                // "C:\work\dms00001\a.rvt".
                sWorkDirPath = WorkingDirectory + sAppPath.Remove(0, MappedDriveLetter.Length); //just change the drive letter
            }
            return sWorkDirPath;
        }

		/// <summary>
		/// Maps (unmaps) application work directory as network drive
		/// </summary>
		/// <param name="bMap">true if to map, false if to unmap</param>
		/// <returns>true, if operation success</returns>
		private bool	MapWorkDir( bool bMap )
		{
            using (new Logger())
            {
                // Without a working directory there is nothing to map or unmap, so both directions
                // fail.
                if (WorkingDirectory == "")
                {
                    return false;
                }
                uint uiFlags;
                if (bMap)
                {
                    uiFlags = DDD_ADD_DEFINITION;
                }
                else
                {
                    uiFlags = DDD_REMOVE_DEFINITION;
                }
                // Before adding, any existing definition of the letter is inspected. If it already
                // points at the working directory the call succeeds without redefining; if it
                // points elsewhere the call fails instead of replacing it.
                if (bMap)
                {
                    StringBuilder sbOutbuffer = new StringBuilder(255);
                    // QueryDosDevice returns the number of characters written, or 0 when the
                    // letter has no definition; in that case the new definition is added below.
                    if (NativeMethods.QueryDosDevice(MappedDriveLetter, sbOutbuffer, 255) != 0)
                    {
                        string sMapping = sbOutbuffer.ToString().ToUpper();
                        // An empty result, or one of four characters or fewer, is treated as no
                        // mapping and falls through to DefineDosDevice.
                        if (sMapping != "" && sbOutbuffer.Length > 4)
                        {
                            //mapping starts with "\??\"
                            sMapping = sMapping.Substring(4);
                            if (!sMapping.EndsWith("\\"))
                            {
                                sMapping += "\\";
                            }
                            // Both sides are upper-cased, use backslashes and end in a single
                            // backslash, so "c:/work" from the provider and "\??\C:\WORK" from the
                            // query compare equal as "C:\WORK\".
                            string sWorkingDirectory = WorkingDirectory.ToUpper().Replace("/", "\\");
                            if (!sWorkingDirectory.EndsWith("\\"))
                            {
                                sWorkingDirectory += "\\";
                            }
                            if (sMapping != sWorkingDirectory)
                            {
                                return false;
                            }
                            return true;
                        }
                    }
                }
                // Adds the letter with the working directory plus a trailing backslash as its
                // target. With DDD_REMOVE_DEFINITION and a null target it removes the letter's
                // current definition instead. The Win32 result is returned.
                return NativeMethods.DefineDosDevice(uiFlags, MappedDriveLetter, bMap ? WorkingDirectory + "\\" : null);
            }
		}

		/// <summary>
		/// Create DSDocument object 
		/// </summary>
		/// <returns></returns>
		public DsDocument	CreateDSDocument(DocType doctype)
		{
			// Every DsDocument the storage hands out is made here. IDs run 1, 2, 3... from the
			// last reset, so the Hashtable.Add below cannot meet a duplicate key, because
			// Initialize and Uninitialize reset the counter and clear the table together. Callers
			// fill in paths, ID and flags afterwards.
			DsDocument	oDoc;
			oDoc = new DsDocument( m_pProvider, doctype );
			// Set document ID
			oDoc.DocID = ++m_lDocCounter;
			// Set AppID
			oDoc.AppID = System.IntPtr.Zero;
            // These handlers re-raise the document's events from this object, adding the local
            // copy found by GetLocalCopyDoc.
            oDoc.WorksharedFileChanged += new DsDocument.WorksharedFileChangedEventHandler(Document_WorksharedFileChanged);
            oDoc.WorksharedFileLocked += new DsDocument.WorksharedFileLockedEventHandler(Document_WorksharedFileLocked);
            // Add document to the list
            m_htDocuments.Add(oDoc.DocID, oDoc);
			return oDoc;
		}

        /// <summary>
        /// Re-raises a document's change notice as WorksharedFileChanged; nothing is raised when no
        /// handler is attached.
        /// </summary>
        private void Document_WorksharedFileChanged(object sender, DsDocument.WorkSharedFileChangedEventArgs e)
        {
            if (WorksharedFileChanged != null)
            {
                WorksharedFileChanged(this, new WorksharedFileChangedEventArgs(e.ChangedDoc, GetLocalCopyDoc(e.ChangedDoc)));
            }
        }
        /// <summary>
        /// Forwards lock changes the same way, passing the document's IsLocked value on unchanged.
        /// </summary>
        private void Document_WorksharedFileLocked(object sender, DsDocument.WorkSharedFileLockedEventArgs e)
        {
            if (WorksharedFileLocked != null)
            {
                WorksharedFileLocked(this, new WorksharedFileLockedEventArgs(e.ChangedDoc, GetLocalCopyDoc(e.ChangedDoc), e.IsLocked));
            }
        }

		/// <summary>
		/// Creates document in storage from path and obtains its attributes
		/// </summary>
		/// <param name="sWorkDirPath"></param>
		/// <returns>New document or null</returns>
		public DsDocument CreateDocument( string sWorkDirPath, DocType doctype )
		{
            // Registers a new server document for a working-directory file. It returns null when
            // no connection can be made or the provider returns an empty ID. It also returns null
            // for any type other than Permission and RevitType, although the server document has
            // then already been created.
            using (new Logger())
            {
                if (!IsConnected())
                {
                    return null;
                }
                DsDocument oDoc = null;
                // Build default local path.
                int permissionFlag = -1;    //don't specify
                if (DocType.Permission == doctype)
                {
                    permissionFlag = 0; //SP_PERMISSION
                }
                string sDocumentODMAID = m_pProvider.CreateDocument(sWorkDirPath, permissionFlag);
                if (sDocumentODMAID != "")
                {
                    Logger.WriteTrace("Document from: " + sWorkDirPath + " is created as " + sDocumentODMAID);
                    // Only these two types get a DsDocument, marked new, writable and remote, with
                    // the given working-directory path.
                    if (doctype == DocType.Permission || doctype == DocType.RevitType)
                    {
                        oDoc = CreateDSDocument(doctype);
                        oDoc.IsNew = true;
                        oDoc.IsReadOnly = false;
                        oDoc.IsRemote = true;
                        oDoc.DocumentODMAID = sDocumentODMAID;
                        oDoc.WorkDirFilePath = sWorkDirPath;
                    }
                }
                return oDoc;
            }
		}
		/// <summary>
		/// Find document in storage by its path
		/// </summary>
		public DsDocument	GetDocumentByAppPath( string sAppFilePath )
		{
			// Linear, case-insensitive comparison of application paths. Hashtable order is
			// unspecified, so if two documents share a path, either one may be returned.
			foreach( DsDocument oDoc in m_htDocuments.Values )
			{
				if ( oDoc.AppFilePath.ToUpper() == sAppFilePath.ToUpper() )
				{
					return oDoc;
				}
			}
			return null;
		}

        //Returns true if specified app file is already opened in Revit or is local copy of CF opened in Revit
        public bool IsDocumentOpenedInApp(string sAppFilePath)
        {
            // Only documents currently open in the host count. A local copy whose central file has
            // the given path also gives true, so asking about a central file reports true while
            // its local copy is open.
            foreach (DsDocument oDoc in m_htDocuments.Values)
            {
                if (oDoc.IsOpenInRevit)
                {
                    if (oDoc.AppFilePath.ToUpper() == sAppFilePath.ToUpper())
                    {
                        return true;
                    }
                    if ((oDoc.DocType == DocType.LocalCopy) && (oDoc.CentralFile != null) && (oDoc.CentralFile.AppFilePath.ToUpper() == sAppFilePath.ToUpper()))
                    {
                        return true;
                    }
                }                
            }
            return false;
        }
		/// <summary>
		/// Find document in storage by its path
		/// </summary>
		internal DsDocument	GetDocumentByWorkDir( string sWorkDirFilePath )
		{
			// The same linear, case-insensitive search as GetDocumentByAppPath, but on
			// working-directory paths; Provider_ReferenceChanged uses it.
			foreach( DsDocument oDoc in m_htDocuments.Values )
			{
				if ( oDoc.WorkDirFilePath.ToUpper() == sWorkDirFilePath.ToUpper() )
				{
					return oDoc;
				}
			}
			return null;
		}
        /// <summary>
		/// Find document in storage by its ID
		/// </summary>
		public DsDocument	GetDocumentByID( long lDocID )
		{
			// The key must be a long: Hashtable compares boxed keys, so a boxed int with the same
			// value would not be found.
			if( m_htDocuments.Contains ( lDocID ) )
			{
				return (DsDocument)m_htDocuments[ lDocID ];
			}
			return null;
		}
		/// <summary>
		/// Find document in storage by its AppID (each Revit document receives window handle as its AppID).
		/// </summary>
		public DsDocument	GetDocumentByAppID( IntPtr oAppID )
		{
			// Documents made by CreateDSDocument start with IntPtr.Zero, so looking up Zero finds
			// one of the documents not yet bound to a window.
			foreach( DsDocument oDoc in m_htDocuments.Values )
			{
				if( oDoc.AppID == oAppID )
				{
					return oDoc;
				}
			}
			return null;
		}
		/// <summary>
		/// Find document in storage by its ODMA ID.
		/// </summary>
		internal DsDocument	GetDocumentByODMAID( string ODMAID )
		{
			// Exact, case-sensitive comparison, unlike the path lookups above.
			foreach( DsDocument oDoc in m_htDocuments.Values )
			{
				if( oDoc.DocumentODMAID == ODMAID )
				{
					return oDoc;
				}
			}
			return null;
		}

        /// <summary>
        /// Update polling intervals for all opened docs. This  is called in Revit when workshared file active state is changed.
        /// </summary>
        public void UpdatePollingIntevalsForAllDocuments()
        {
            // Enumerates the live table, so UpdatePollingIntervals must not add or remove
            // documents while this runs.
            foreach (DsDocument oDoc in m_htDocuments.Values)
            {
                oDoc.UpdatePollingIntervals();
            }
        }
		/// <summary>
		/// This function opens document read-only and returns its local path
		/// </summary>
		/// <param name="sWorkDirFilePath">Working directory path</param>
		/// <returns></returns>
		public	bool OpenDocumentReadOnly( string sWorkDirFilePath, ref string sLocalPath, ref string sDocumentODMAID, bool bIsPermissionFile)
		{
            using (new Logger())
            {
                // Returns false without opening when the working-directory path has no server ID.
                // Otherwise sDocumentODMAID is set even if the open that follows fails.
                sDocumentODMAID = m_pProvider.LocalPathToODMAID(sWorkDirFilePath);
                if (sDocumentODMAID == "")
                    return false;
                // Success is judged only by a non-empty local path from the provider;
                // bIsPermissionFile is passed through unchanged.
                sLocalPath = m_pProvider.OpenDocumentReadonly(sDocumentODMAID, bIsPermissionFile);
                if (sLocalPath != "")
                {
                    return true;
                }
                return false;
            }
		}

		/// <summary>
		/// Read-write counterpart of OpenDocumentReadOnly. bIsReadOnly is reset to false on entry
		/// and then carries the provider's answer, and bCancelled reports a cancel.
		/// </summary>
		internal	bool OpenDocumentReadWrite( string sWorkDirFilePath, ref string sLocalPath, 
			ref string sDocumentODMAID, ref bool bIsReadOnly, bool bSilent, ref bool bCancelled )
		{
            using (new Logger())
            {
                bIsReadOnly = false;
                sDocumentODMAID = m_pProvider.LocalPathToODMAID(sWorkDirFilePath);
                if (sDocumentODMAID == "")
                    return false;
                // The last argument is false here, whereas Provider_DDEOpenEvent passes true
                // through OpenDocumentReadWriteWithRetry.
                sLocalPath = m_pProvider.OpenDocumentReadWrite(sDocumentODMAID, ref bIsReadOnly, bSilent, ref bCancelled, false);
                if (sLocalPath != "")
                {
                    return true;
                }
                return false;
            }
		}

        /// <summary>
        /// Verifies if specified path points to the work directory.
        /// </summary>
        public bool IsPathPointsToWorkDir(string sFilePath)
        {
            // Working directory can be different so better to use pattern to check. 
            // \dms12345\ and \d1234567\ in any subfolder of work dir can't be other than work dir data source.
            Regex MyRegex = new Regex(@"^.+\\((dms\d{5})|(d\d{7}))(\\ver\d{5})?\\[^\\]+$", RegexOptions.IgnoreCase);
            // "X:\dms00012\a.rvt" and "X:\d0000123\ver00003\a.rvt" match. "X:\dms00012\sub\a.rvt"
            // does not, because only one optional version folder may sit between the numbered
            // folder and the file name.
            if( !MyRegex.IsMatch(sFilePath) )
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Checks if file is connected to PW
        /// </summary>
        /// <param name="sFilePath"></param>
        /// <returns></returns>
        public ErrStatus IsPWFile(string sFilePath)
        {
            // Classifies a path as server-backed (OK) or local (OpenFromDisk), and gives Fail for
            // null or empty input. It makes the same drive checks as the start of
            // PrepareFileForOpening, but never logs in.
            if(String.IsNullOrEmpty(sFilePath))
            {
                return ErrStatus.Fail;
            }
            // A UNC path such as "\\server\share\a.rvt" gives a file URI with authority "server"
            // and counts as a disk file, while "C:\a.rvt" has an empty authority. A relative path
            // makes the Uri constructor throw UriFormatException.
            Uri oFileUri = new Uri(sFilePath);
            if (!String.IsNullOrEmpty(oFileUri.Authority))
            {
                return ErrStatus.OpenFromDisk;
            }
            DriveInfo[] oDrivesList = DriveInfo.GetDrives();
            // Check if path lies under (any) network drive.
            foreach (DriveInfo oDriveInfo in oDrivesList)
            {
                string sDriveLetter = oDriveInfo.Name.ToUpper();
                // Drive names look like "C:\"; dropping the last character gives "C:", the same
                // form as m_sMappedDriveLetter.
                sDriveLetter = sDriveLetter.Remove(sDriveLetter.Length - 1);    //remove trailing backslash
                if (sFilePath.ToUpper().StartsWith(sDriveLetter))
                {
                    // The field, not the MappedDriveLetter property, is tested. Until the letter
                    // has been looked up, the decision rests on the folder pattern and the device
                    // mapping.
                    if (m_sMappedDriveLetter == "")
                    {
                        if (!IsPathPointsToWorkDir(sFilePath))
                        {
                            return ErrStatus.OpenFromDisk;
                        }
                        else
                        {
                            // Verify if path points to network drive. Files on local drives similar to work dir are allowed too.
                            StringBuilder mapStr = new StringBuilder(255);
                            // Only a DOS device target starting with "\??\" returns OK here. Any
                            // other answer lets the loop continue, and the method still ends in OK
                            // after it.
                            if (NativeMethods.QueryDosDevice(sDriveLetter, mapStr, 255) != 0)
                            {
                                if (mapStr.ToString().StartsWith("\\??\\"))
                                {
                                    return ErrStatus.OK;
                                }
                            }
                        }

                    }
                    else
                    {
                        // Once the letter is known, only paths on that exact letter are server
                        // files; with "X:", a path on "C:" is OpenFromDisk.
                        if (m_sMappedDriveLetter != sDriveLetter)
                        {
                            return ErrStatus.OpenFromDisk;
                        }
                        else
                        {
                            return ErrStatus.OK;
                        }
                    }
                }
            }
            // Reached when no drive matched the path, or when none of the branches above returned.
            return ErrStatus.OK;
        }

		/// <summary>
		/// Prepares document for opening: opens local copy, creates new DS document
		/// </summary>
		public ErrStatus PrepareFileForOpening( string sFilePath, DocType docType, ref DsDocument oDoc, bool bSilent, bool bAsReadOnly, bool bCheckoutRequired)
		{
            using (new Logger())
            {
                // Turns a host path into an opened server document plus a registered DsDocument.
                // Paths that are not local, paths off the mapped drive and cases without a
                // connection return OpenFromDisk. A failed open gives Fail or Cancel, and OK
                // leaves the new document in oDoc.
                Uri fileUri = new Uri(sFilePath);
                if (!String.IsNullOrEmpty(fileUri.Authority))
                {
                    return ErrStatus.OpenFromDisk;
                }

                // The same drive classification as IsPWFile, except that a working-directory-like
                // path on a DOS-device drive triggers IsConnected, and a failed connection ends in
                // OpenFromDisk.
                DriveInfo[] oDrivesList = DriveInfo.GetDrives();
                // Check if path lies under (any) network drive.
                foreach (DriveInfo oDriveInfo in oDrivesList)
                {
                    string sDriveLetter = oDriveInfo.Name.ToUpper();
                    sDriveLetter = sDriveLetter.Remove(sDriveLetter.Length - 1);    //remove trailing backslash
                    if (sFilePath.ToUpper().StartsWith(sDriveLetter))
                    {
                        if (m_sMappedDriveLetter == "")
                        {
                            if (!IsPathPointsToWorkDir(sFilePath))
                            {
                                return ErrStatus.OpenFromDisk;
                            }
                            else
                            {
                                // Verify if path points to network drive. Files on local drives similar to work dir are allowed too.
                                StringBuilder mapStr = new StringBuilder(255);
                                if (NativeMethods.QueryDosDevice(sDriveLetter, mapStr, 255) != 0)
                                {
                                    if (mapStr.ToString().StartsWith("\\??\\"))
                                    {
                                        // IsConnected may log in and map the drive. Mapping reads
                                        // MappedDriveLetter, which fills m_sMappedDriveLetter so
                                        // that the empty check below can pass.
                                        if (!IsConnected())
                                        {
                                            return ErrStatus.OpenFromDisk;
                                        }
                                    }
                                }
                            }

                        }
                        else
                        {
                            // With a known letter, a path on any other drive is a local file.
                            if (m_sMappedDriveLetter != sDriveLetter)
                            {
                                return ErrStatus.OpenFromDisk;
                            }
                        }
                    }
                }
                // A letter that is still empty means no mapping was made in this session, so the
                // file opens from disk.
                if (string.IsNullOrEmpty(m_sMappedDriveLetter))
                {
                    return ErrStatus.OpenFromDisk;
                }

                // Continue  for documents on work dir network drive only.
                if (!sFilePath.ToUpper().StartsWith(MappedDriveLetter + "\\"))
                {
                    return ErrStatus.OpenFromDisk;
                }
                // Translates "X:\..." back to working-directory form; an empty result gives Fail
                // below.
                string sWorkDirPath = GetWorkDirPath(sFilePath, docType);
                string sLocalPath = "";
                string sDocumentODMAID = "";

                // Stays true for read-only requests. For read-write requests,
                // OpenDocumentReadWrite resets it and the provider's answer is what
                // oDoc.IsReadOnly finally gets.
                bool bIsReadOnly = bAsReadOnly;
                bool bCancelled = false;

                if (sWorkDirPath == "")
                {
                    return ErrStatus.Fail;
                }

                bool bOpenResult = false;
                // Read-only requests copy the file out. A read-write request the user cancels
                // returns Cancel at once.
                if (bAsReadOnly)
                {
                    bOpenResult = OpenDocumentReadOnly(sWorkDirPath, ref sLocalPath, ref sDocumentODMAID, false);
                }
                else
                {
                    bOpenResult = OpenDocumentReadWrite(sWorkDirPath, ref sLocalPath, ref sDocumentODMAID, ref bIsReadOnly, bSilent, ref bCancelled);
                    if (!bOpenResult)
                    {
                        if (bCancelled)
                        {
                            return ErrStatus.Cancel;
                        }
                    }
                }
                // bCancelled is set only by the read-write branch, so a failed read-only open
                // always ends in Fail here.
                if (!bOpenResult)
                {
                    if (bCancelled)
                    {
                        return ErrStatus.Cancel;
                    }
                    else
                    {
                        return ErrStatus.Fail;
                    }
                }
                // A silent read-write request that came back read-only fails instead of continuing
                // read-only. The provider has already returned a local path by then, but no
                // DsDocument is created.
                if (bIsReadOnly && bSilent && !bAsReadOnly)
                {
                    return ErrStatus.Fail;// Checkout required
                }
                // Create document and add it to hash table
                oDoc = CreateDSDocument(docType);
                // Store document path
                oDoc.WorkDirFilePath = sLocalPath;

                // Store PW Document ID
                oDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(sLocalPath);

                // The server ID is looked up again from the local path rather than reusing the one
                // found before opening.
                oDoc.IsReadOnly = bIsReadOnly;
                oDoc.IsRemote = true;
                return ErrStatus.OK;
            }
		}

        /// <summary>
		/// Prepares document for opening: opens local copy, creates new DS document
		/// </summary>
		public ErrStatus PrepareCentralFileForOpening(string sCentralFilePath, ref DsDocument oCentralDoc, bool bCheckoutRequired)
        {
            using (new Logger())
            {
                // Central files are always opened silently and for writing, so one that could only
                // be opened read-only gives Fail through the check in PrepareFileForOpening.
                ErrStatus oStatus = PrepareFileForOpening(sCentralFilePath, DocType.CentralFile, ref oCentralDoc, true, false, bCheckoutRequired);
                if (oStatus == ErrStatus.OK)
                {
                    // If the permission documents cannot be set up, Fail is returned, but
                    // oCentralDoc stays registered in m_htDocuments.
                    if (!oCentralDoc.InitializePermissionDocuments(false))
                    {
                        return ErrStatus.Fail;
                    }
                    // Start polling for central file after permission documents are created
                    oCentralDoc.StartPolling(true);
                }
                return oStatus;
            }
		}

        /// <summary>
        /// Verifies if connection to PW server is established. Makes a login if required.
        /// </summary>
        /// <returns>True if user is connected to server or false otherwise.</returns>
        public bool IsConnected()
        {
            // Login is tried only while the cached flag is false. A true flag is trusted until
            // Provider_ServerConnectionLost, Initialize(true) or Uninitialize(true) clears it.
            if (!m_bIsConnected)
            {
                m_bIsConnected = this.Login();
            }
            return m_bIsConnected;
        }

        //Toggle permission documents writing behavior according to current Revit version
        public void SetIsRevit2024orHigher(bool isRevit2024orHigher)
        {
            // The flag is stored in the static PermissionFiles.IsRevit2024orHigher, so it applies
            // to the whole process.
            PermissionFiles.IsRevit2024orHigher = isRevit2024orHigher;
        }

		/// <summary>
		/// Login current user
		/// </summary>
		/// <returns></returns>
		private bool Login()
		{
            using (new Logger())
            {
                bool bLoginSucceeded = false;
                // While a login is recorded, this returns false without contacting the provider.
                // IsConnected then stays false until m_loginWasPerformed is cleared by
                // Initialize(true), Uninitialize(true) or Provider_ServerConnectionLost.
                if (!m_loginWasPerformed)
                {
                    // AppWindow must already be set, since its Handle goes to the provider's
                    // login.
                    if (m_pProvider.Login(AppWindow.Handle))
                    {
                        Logger.WriteTrace("Revit integration logged in to PW");
                        // A login only counts when the working-directory drive is also mapped.
                        // Otherwise the provider session is ended with a message naming the drive
                        // letter.
                        bLoginSucceeded = this.InitWorkDirMapping();
                        if (!bLoginSucceeded)
                        {
                            m_pProvider.Logout(string.Format(LocalizedStrings.DriveMappingFail, MappedDriveLetter));
                        }
                    }
                    // Records the combined result, so after a failed mapping m_loginWasPerformed
                    // stays false and the next IsConnected tries the whole login again.
                    m_loginWasPerformed = bLoginSucceeded;

                }
                return bLoginSucceeded;
            }
		}
        
        /// <summary>
        /// Checks working directory mapping and map network drive.
        /// </summary>
        /// <returns></returns>
        private bool InitWorkDirMapping()
        {
            // Map network drive
            if (WorkingDirectory == "")
            {
                return false;
            }
            // These provider settings are applied before mapping on every call, including calls
            // from Provider_DDEOpenEvent.
            m_pProvider.DisableProgressBar();
            m_pProvider.EnableDocumentCache(true);
            // m_bDriveMapped is set only below, so this clean-up runs until the first successful
            // mapping. UnmapWorkDir leaves the letter alone while another matching process runs.
            if (!m_bDriveMapped)
            {
                // Remove currently mapped drive
                UnmapWorkDir();
            }
            // MapWorkDir(true) succeeds when the letter is added or already points to the working
            // directory, and fails when it points elsewhere.
            if (!MapWorkDir(true))
            {
                // Clearing the cache makes the next WorkingDirectory read ask the provider again.
                m_sWorkDirPath = "";
                return (false);
            }
            m_bDriveMapped = true;
            return true;
        }
		/// <summary>
		/// Load document using open dialog and support of different doc types
		/// </summary>
		/// <param name="dlgTitle">Dialog title</param>
		/// <returns></returns>
		public ErrStatus LoadMultipleFamilyDialog(out List<DsDocument> oDocList, string sDialogTitle, string sFileDialogFilters)
		{
		    List<string>	sLocalPaths;
			List<string>	alValidExt;
			string			filter;
			string          sReturn;
            // Lets the user pick several family files on the server. It returns OpenFromDisk
            // without a connection, without a usable filter or when the provider raises
            // bIsOpenDialog, and Cancel on an empty answer. Otherwise it returns OK with one
            // read-only DsDocument per picked file. The dialog reopens until every picked
            // extension is allowed.
            using(new Logger())
            {
			    sLocalPaths = new List<string>();
			    oDocList=new List<DsDocument>();

			    if( !IsConnected() )
			    {
				    return ErrStatus.OpenFromDisk;
			    }
			    alValidExt = new List<string>(0);
			    // alValidExt receives dotted extensions such as ".rfa" from the filter text, which
			    // is the form the check below compares against.
			    filter = ParseOpenFileDialogFilters(sFileDialogFilters, ref alValidExt);
			    if (String.IsNullOrEmpty(filter))
			    {
				    return ErrStatus.OpenFromDisk;
			    }
                bool bExtIsvalid;
                do
                {
                    sReturn = "";
                    bool bIsOpenDialog = false;
                    sLocalPaths.Clear();
				    // Return path
                    sReturn = m_pProvider.SelectAndOpenDocuments(ref bIsOpenDialog, sDialogTitle, filter);
                    // A raised bIsOpenDialog ends the call with OpenFromDisk before any returned
                    // path is examined.
                    if (bIsOpenDialog)
                    {
                        return ErrStatus.OpenFromDisk;
                    }
                    if (sReturn == null || sReturn == "")
                    {
					    // Cancelled
					    return ErrStatus.Cancel;
                    }
				    // Check if network path is returned
                    string[] arPaths = sReturn.Split('|');
                    bExtIsvalid = true;
                    // The provider returns paths separated by '|'. Empty pieces, such as the one
                    // after a trailing separator, are ignored.
                    foreach (string sPath in arPaths)
                    {
                        if (!String.IsNullOrEmpty(sPath))
                        {
                            string sPathExt = Path.GetExtension(sPath).ToLower();
                            // One disallowed extension rejects the whole selection: the warning is
                            // shown, the paths collected so far are discarded and the dialog opens
                            // again.
                            if (!alValidExt.Contains(Path.GetExtension(sPathExt).ToLower()))
                            {
                                // Invalid file extension
                                MessageBox.Show(DocStorage.Instance.AppWindow, LocalizedStrings.WrongFileExtMsg, LocalizedStrings.GeneralDlgTitle,
                                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                bExtIsvalid = false;
                                break;
                            }
                            // The first two characters are replaced by the mapped letter, so
                            // "W:\lib\a.rfa" becomes "X:\lib\a.rfa" when the letter is "X:".
                            sLocalPaths.Add(MappedDriveLetter + sPath.Substring(2));
                        }
                    }
                } while (!bExtIsvalid);
			    // Documents are created only after the whole selection has passed, so a rejected
			    // selection leaves nothing registered.
			    foreach (string sLocalPath in sLocalPaths)
			    {
				    DsDocument	oDoc;
				    oDoc = CreateDSDocument(DocType.Family);
				    // we need AppFilePath here because ODMA_ID is unknown untill we do Add in Revit
				    oDoc.AppFilePath = sLocalPath;
                    // The ID is looked up from WorkDirFilePath, which this method never assigns
                    // directly; only AppFilePath is set above.
                    oDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(oDoc.WorkDirFilePath);
				    oDoc.IsReadOnly = true;
				    oDoc.IsRemote = true;
				    oDocList.Add(oDoc);
			    }
            }
			return ErrStatus.OK;
		}	

		/// <summary>
		/// Builds a one-entry filter from a file's extension using m_htFileExtensions, in the form
		/// "&lt;description&gt;|*&lt;ext&gt;||", and adds the extension to alValidExt. JPEG files
		/// get one combined entry accepting both ".jpg" and ".jpeg". An unknown extension gives ""
		/// and adds nothing.
		/// </summary>
		private string GetOpenDialogFilterByPath(string sFilePath, ref List<string> alValidExt)
		{
			string	filter = "";
            string  ext = Path.GetExtension(sFilePath).ToLower();
            if (m_htFileExtensions.Contains(ext))
            {
                if (".jpg" == ext || ".jpeg" == ext)
                {
                    filter += LocalizedStrings.JPEGFilesExt;
                    alValidExt.Add(".jpeg");
                    alValidExt.Add(".jpg");
                }
                else
                {
                    filter += m_htFileExtensions[ext] + "|*" + ext + "||";
                    alValidExt.Add(ext);
                }
            }
			return filter;
		}

        /// <summary>
        /// Asks the user for a replacement for an existing link, restricted to the link's own file
        /// type. The choice goes through SelectReferenceToAttach as a non-import, with the
        /// open-from-disk button disabled.
        /// </summary>
        public ErrStatus SelectLinkToReplace(ref DsDocument oLinkDoc, string sMasterDocPath, string sLinkPathToReplace, string sDocumentToHighlightOdmaId)
        {
            using (new Logger())
            {
                if (!IsConnected())
                {
                    return ErrStatus.OpenFromDisk;
                }
                List<string> alValidExt = new List<string>(0);
                // For example, a link "X:\dms00001\site.dwg" gives the DWG description followed by
                // "|*.dwg||".
                string sFilter = GetOpenDialogFilterByPath(sLinkPathToReplace, ref alValidExt);
                if (String.IsNullOrEmpty(sFilter))
                {
                    return ErrStatus.Cancel;
                }
                // The master path is converted to working-directory form so that
                // SelectReferenceToAttach can refuse the master itself. The new document's type
                // follows the replaced link's extension.
                return SelectReferenceToAttach(GetWorkDirPath(sMasterDocPath, DocType.CADLink),
                                               ref oLinkDoc, GetTypeByExtension(Path.GetExtension(sLinkPathToReplace).ToLower()), false,
                                               LocalizedStrings.SelectLinkTitle, sFilter, sDocumentToHighlightOdmaId, false);
            }
        }

        //Parse string to extract file extension. All other characters than letters and digits are removed from result.
        private string GetFileExtensionFromFilterString(string sSourceString)
        {
            // Pulls one "*.ext" pattern out of a filter fragment, from "*." up to ")" or the end,
            // trimmed and lower-cased: "Family Files (*.RFA)" gives "*.rfa". A null or empty input
            // gives "".
            string sResult = "";
            int extIndex = 0;
            int extLastIndex = 0;
            if (!String.IsNullOrEmpty(sSourceString))
            {
                // Without "*.", the fragment is used from its start, so "rfa" and ".rfa" both end
                // up as "*.rfa" below.
                extIndex = sSourceString.IndexOf("*.", extIndex);
                if (extIndex < 0)
                {
                    extIndex = 0;
                }
                // Fragments produced by splitting at ',' often lack the ")": "Images (*.bmp" gives
                // "*.bmp".
                extLastIndex = sSourceString.IndexOf(")", extIndex);
                if (extLastIndex < 0)
                {
                    extLastIndex = sSourceString.Length;
                }
                sResult = sSourceString.Substring(extIndex, extLastIndex - extIndex);
                sResult = sResult.Trim().ToLower();
                if (!sResult.StartsWith("*."))
                {
                    if (sResult.StartsWith("."))
                    {
                        sResult = "*" + sResult;
                    }
                    else
                    {
                        sResult = "*." + sResult;
                    }
                }
            }
            return sResult;
        }

	    /// <summary>
	    /// Converts a list such as "Family Files (*.rfa);All Files (*.*)" into dialog filter form
	    /// and collects the allowed dotted extensions. That example gives "Family Files
	    /// (*.rfa)|*.rfa||" and adds ".rfa"; the "*.*" entry is dropped. The result is empty when
	    /// no entry yields an extension.
	    /// </summary>
	    public string ParseOpenFileDialogFilters(string sOriginalFileFilters, ref List<string> alValidExt)
	    {
            string sFilters = "";
            char[] seps = {',',';'};

            if (String.IsNullOrEmpty(sOriginalFileFilters))
            {
                return sFilters;
            }
            // Each ';' piece becomes one filter entry, and ',' separates several patterns inside
            // it: "Images (*.bmp, *.jpg)" gives "Images (*.bmp, *.jpg)|*.bmp;*.jpg|".
            string[] sFilterStrings = sOriginalFileFilters.Split(new char[] { ';' });
            foreach (var sFilter in sFilterStrings)
            {
                if (!String.IsNullOrEmpty(sFilter))
                {
                    string sFilterDescr = "";
                    string sFilterExt = "";
                    string[] sOptions = sFilter.Split(seps);
                    List<string> sOptionExts = new List<string>(0);
                    foreach (var sOption in sOptions)
                    {
                        string sExt = GetFileExtensionFromFilterString(sOption);
                        // Wildcard-only patterns and fragments that give nothing are skipped, so
                        // "All Files (*.*)" never widens the allowed list.
                        if (String.IsNullOrEmpty(sExt) || "*.*" == sExt)
                        {
                            continue;
                        }
                        // alValidExt is shared across entries and may already hold the caller's
                        // values; an extension is added only once.
                        if (!alValidExt.Contains(sExt.Substring(1)))
                        {
                            alValidExt.Add(sExt.Substring(1)); //skip wildcard (*) char in beginning
                        }
                        // Inside one entry, a repeated extension appears only once in the
                        // description and the pattern list.
                        if (!sOptionExts.Contains(sExt.Substring(1)))
                        {
                            sOptionExts.Add(sExt.Substring(1)); //skip wildcard (*) char in beginning
                            sFilterDescr += sOption + ",";
                            sFilterExt += sExt + ";";
                        }
                    }
                    if (!String.IsNullOrEmpty(sFilterDescr))
                    {
                        // Drops the trailing comma and closes the bracket when the split left it
                        // open.
                        sFilterDescr = sFilterDescr.Substring(0, sFilterDescr.Length - 1);
                        if (!sFilterDescr.Trim().EndsWith(")"))
                        {
                            sFilterDescr += ")";
                        }
                        // The pattern list ends in ';', which the next statement removes before
                        // the entry's closing '|'.
                        sFilters += sFilterDescr + "|" + sFilterExt;
                        sFilters = sFilters.Substring(0, sFilters.Length - 1);
                        sFilters += "|";
                    }
                }
            }
            // The extra '|' forms the "||" ending that the other filters in this class also use.
            if (!String.IsNullOrEmpty(sFilters))
            {
                sFilters += "|";
            }
            if (alValidExt.Count == 0)
            {
                sFilters = "";
            }
            return sFilters; 
	    }

		/// <summary>
		/// Load document using open dialog and support of different doc types
		/// </summary>
		/// <param name="dlgTitle">Dialog title</param>
		/// <returns></returns>
		public ErrStatus OpenFileDialog(ref DsDocument oDoc, bool bReadOnly, string sDialogTitle, string sFileDialogFilters)
		{
            // Lets the user pick one server document, either copied out read-only or opened
            // through the provider's open dialog, and registers it. It returns OpenFromDisk
            // without a connection, without a usable filter or when the provider reports a host
            // path. It returns Cancel when the dialog returns false, and OK with oDoc set
            // otherwise.
            List<string> alValidExt; 
			string			filter;
			string          sReturn;
            using(new Logger())
            {
			    if( !IsConnected() )
			    {
				    return ErrStatus.OpenFromDisk;
			    }

                alValidExt = new List<string>(0);
                filter = ParseOpenFileDialogFilters(sFileDialogFilters, ref alValidExt);
                if (String.IsNullOrEmpty(filter))
                {
                    return ErrStatus.OpenFromDisk;
                }

                // bRetry repeats the dialog after an open that failed, and bReadOnlyUpdated after
                // a pick with a disallowed extension; a valid pick leaves through break.
                bool bRetry = false;
                bool bReadOnlyUpdated = false;
                do
                {
				    // Return path
				    bool bIsAppFilePath = false;
                    bool bCanceled = false;
                    bReadOnlyUpdated = false;
				    sReturn = "";
                    // In read-only mode CopyOutFileDialog never sets bCanceled, so there is no
                    // retry path. In read-write mode bReadOnly is passed by reference, so the
                    // provider's answer ends up in oDoc.IsReadOnly.
                    if (bReadOnly)
                    {
                        bReadOnlyUpdated = m_pProvider.CopyOutFileDialog(ref sReturn, ref bIsAppFilePath, sDialogTitle, filter);
                    }
                    else
                    {
                        bReadOnlyUpdated = m_pProvider.OpenDocumentDialog(ref sReturn, ref bReadOnly, ref bIsAppFilePath, sDialogTitle, filter, ref bCanceled);
                    }
                    // A set bCanceled is reported as a document that could not be opened or
                    // checked out, and the dialog reopens.
                    bRetry = bCanceled;
                    if (bRetry)
                    {
                        MessageBox.Show(DocStorage.Instance.AppWindow, 
                            bReadOnly ? LocalizedStrings.CannotOpenSelectedDocument : LocalizedStrings.CannotCheckOutSelectedDocument,
                            LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                    }
                    else if (bReadOnlyUpdated)
                    {
				        if ( bIsAppFilePath )
				        {
					        // Network path is returned
					        return ErrStatus.OpenFromDisk;
				        }

                        // alValidExt holds dotted lower-case extensions such as ".rvt", the same
                        // form Path.GetExtension gives after ToLower.
                        if (alValidExt.Contains(Path.GetExtension(sReturn).ToLower()))
		                {
			                break;
		                }
		                else
		                {
			                // Invalid file extension
			                MessageBox.Show( DocStorage.Instance.AppWindow, LocalizedStrings.WrongFileExtMsg, LocalizedStrings.GeneralDlgTitle, 
				                MessageBoxButtons.OK, MessageBoxIcon.Warning );
			                // The rejected document is closed through the provider before the
			                // dialog reopens.
			                m_pProvider.CloseDocument( sReturn );
		                }
                    }
                    else
                    {
                        return ErrStatus.Cancel;
                    }
                } while (bRetry || bReadOnlyUpdated);

                // The type comes from the extension, so this one dialog can yield projects,
                // families or any other known type.
                DocType eDocType = GetTypeByExtension(Path.GetExtension(sReturn).ToLower());
			    oDoc = CreateDSDocument(eDocType);
			    // set paths

			    // Store document path
			    oDoc.WorkDirFilePath = sReturn;

			    // Store PW Document ID
			    oDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(sReturn);

			    oDoc.IsReadOnly = bReadOnly;
			    oDoc.IsRemote = true;
			    return ErrStatus.OK;
            }
		}

		/// <summary>
		/// Select types by document type
		/// </summary>
		/// <param name="doctype"></param>
		/// <param name="dlgTitle"></param>
		/// <returns></returns>
		public	ErrStatus SelectFileByTypeDialog(ref DsDocument oDoc, DocType doctype, string sDlgTitle)
		{
            // Copies out one read-only server file of the given type. The dialog filter comes from
            // the switch below and the allowed extensions from GetExtensionsByType. A pick with
            // another extension is closed and the dialog shown again, until a valid pick, a cancel
            // or a host path ends the loop.
            using(new Logger())
            {
                if (!IsConnected())
                {
                    return ErrStatus.OpenFromDisk;
                }

                //Obtain list of valid file extensions and convert list to array
                ArrayList arValidExt = GetExtensionsByType(doctype);
                string filter = null;

                // A type without a case here leaves filter null, and the null value is passed to
                // the provider as it is.
                switch (doctype)
                {
                case DocType.ProjTemplate:
                    {
                        filter = LocalizedStrings.TemplateDescr + "|*.rte||";
                        break;
                    }
                case DocType.FamilyTemplate:
                    {
                        filter = LocalizedStrings.FamilyTemplateDescr + "|*.rft||";
                        break;
                    }
                case DocType.Project:
                    {
                        filter = LocalizedStrings.ProjectDescr + "|*.rvt||";
                        break;
                    }
                // Image and PDF offer the same formats in a different order, so the dialog starts
                // on a different entry, while GetExtensionsByType gives both types the same
                // allowed set.
                case DocType.Image:
                    {
                        filter = LocalizedStrings.AllimagesExt + "|*.bmp;*.jpg;*.jpeg;*.png;*.tif|"
                        + LocalizedStrings.BitmapFilesExt + "|*.bmp|" + LocalizedStrings.JPEGFilesExt 
                        + "|*.jpg;*.jpeg|" 
                        + LocalizedStrings.PDFExt + "|*.pdf|" + LocalizedStrings.PNGExt + "|*.png"
                        + "|" + LocalizedStrings.TIFFExt + "|*.tif||";
                        break;
                    }
                case DocType.PDF:
                    {
                        filter = LocalizedStrings.PDFExt + "|*.pdf|" 
                        + LocalizedStrings.BitmapFilesExt + "|*.bmp|" + LocalizedStrings.JPEGFilesExt + "|*.jpg;*.jpeg|" + LocalizedStrings.PNGExt + "|*.png|" 
                        + LocalizedStrings.TIFFExt + "|*.tif|" + LocalizedStrings.AllimagesExt + "|*.bmp;*.jpg;*.jpeg;*.png;*.tif||";
                        break;
                    }
                case DocType.DGNSeed:
                    {
                        // The DGN seed filter is set only when ".dgn" is in the allowed list,
                        // which GetExtensionsByType always provides for DGNSeed.
                        if (arValidExt.Contains(".dgn"))
                        {
                            filter = LocalizedStrings.DGNExt + "|*.dgn||";
                        }
                        break;
                    }
                case DocType.ExportLayers:
                    {
                        filter = LocalizedStrings.ExportLayersDescr + "|*.txt||";
                        break;
                    }
                case DocType.TextFile:
                    {
                        filter = LocalizedStrings.TextFilesDescr + "|*.txt||";
                        break;
                    }
                case DocType.LinetypesFile:
                    {
                        filter = LocalizedStrings.LinetypesFilesDescr + "|*.lin||";
                        break;
                    }
                case DocType.PatternsFile:
                    {
                        filter = LocalizedStrings.PatternsFilesDescr + "|*.pat||";
                        break;
                    }
                case DocType.LibraryFile:
                    {
                        filter = LocalizedStrings.LibraryFilesDescr + "|*.adstlib||";
                        break;
                    }
                case DocType.ImportView2D:
                    {
                        filter = LocalizedStrings.AllImportView2DDescr + "|*.rvt;*.adsk" 
                        + "|" + LocalizedStrings.ProjectDescr + "|*.rvt|" + LocalizedStrings.AutodeskExForDescr 
                        + "|*.adsk||";
                        break;
                    }
                case DocType.GbXML:
                    {
                        filter = LocalizedStrings.XMLFilesDescr + "|*.xml||";
                        break;
                    }
                case DocType.BuildingComp:
                    {
                        filter = LocalizedStrings.AutodeskExForDescr + "|*.adsk||";
                        break;
                    }
                case DocType.IFC:
                    {
                        filter = LocalizedStrings.IFCDescr + "|*.ifc||";
                        break;
                    }
                case DocType.ImportIFC:
                    {
                        filter = LocalizedStrings.ImportIFCDescr + "|*.txt||";
                        break;
                    }
                }

                string sReturn;
                while (true)
                {
                    // Return path
                    sReturn = "";
                    bool bIsOpenDialog = false;
                    // Returns false when the user cancels. bIsOpenDialog is checked only after a
                    // successful selection.
                    bool bSelected = m_pProvider.CopyOutFileDialog(ref sReturn, ref bIsOpenDialog, sDlgTitle, filter);
                    if (!bSelected)
                    {
                        return ErrStatus.Cancel;
                    }
                    else if (bIsOpenDialog)
                    {
                        // Network path is returned
                        return ErrStatus.OpenFromDisk;
                    }
                    // ArrayList.Contains compares strings by value, so ".JPG" passes once
                    // lower-cased.
                    if (arValidExt.Contains(Path.GetExtension(sReturn).ToLower()))
                    {
                        break;
                    }
                    else
                    {
                        // Invalid file extension
                        MessageBox.Show(DocStorage.Instance.AppWindow, LocalizedStrings.WrongFileExtMsg, LocalizedStrings.GeneralDlgTitle,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        // The rejected file is closed through the provider before the next round.
                        m_pProvider.CloseDocument(sReturn);
                    }
                }

                // Create temp doc
                oDoc = CreateDSDocument(doctype);
                // Store document path
                oDoc.WorkDirFilePath = sReturn;
                // Store PW Document ID
                oDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(sReturn);
                oDoc.IsReadOnly = true;
                oDoc.IsRemote = true;
                return ErrStatus.OK;
            }
		}

        //*************************************************************************
        //  Method: SelectReferenceToAttach()
        //
        /// <summary>
        /// Processing standard Revit open document dialog
        /// </summary>
        /// <param name="sDialogTitle">Title of dialog to display</param>
        /// <returns>Appropriate result code</returns>
        //*************************************************************************
        public ErrStatus SelectReferenceToAttach(string sMasterWorkDirPath, ref DsDocument oDoc, DocType doctype, bool bIsImport, string sDialogTitle, string sFileDialogFilters, string sDocumentToHighlightOdmaId, bool bEnableOpenFromDisk)
        {
            // Shows the provider's reference dialog until the user picks an allowed file that is
            // not the master itself. The pick is registered as a read-only remote document of the
            // given type, with the ID the dialog returned. Any dialog result other than
            // ProcessInApplication is cast straight to ErrStatus and returned, so the two enums
            // must keep matching values.
            using (new Logger())
            {
                if (!IsConnected())
                {
                    return ErrStatus.OpenFromDisk;
                }

                PWIntegratorNet.FileDialogResult nDialogResult = PWIntegratorNet.FileDialogResult.ProcessInApplication;

                //Parse file filters
                List<string> alValidExt = new List<string>(0);
                string filter = ParseOpenFileDialogFilters(sFileDialogFilters, ref alValidExt);
                if (string.IsNullOrEmpty(filter))
                {
                    return ErrStatus.OpenFromDisk;
                }
                string returnFile, returnId;
                while (true)
                {
                    // Return path
                    returnFile = null;
                    returnId = null;

                    // Set before every dialog, since the dialog reopens after each warning below.
                    m_pProvider.EnableOpenFromDiskBtn(bEnableOpenFromDisk);
                    nDialogResult = m_pProvider.ReferenceSelectToAttach(sDialogTitle, filter, sDocumentToHighlightOdmaId, out returnFile, out returnId);
                    // The self-link check compares the returned path with sMasterWorkDirPath
                    // ignoring case, so callers must pass the master in working-directory form, as
                    // SelectLinkToReplace does. Imports skip this check.
                    if (nDialogResult != PWIntegratorNet.FileDialogResult.ProcessInApplication)
                    {
                        return (ErrStatus)nDialogResult;
                    }
                    else if (!bIsImport && (returnFile.ToLower() == sMasterWorkDirPath.ToLower()))
                    {
                        MessageBox.Show(DocStorage.Instance.AppWindow, LocalizedStrings.LinkToItselfWarning, LocalizedStrings.GeneralDlgTitle,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }
                    else if (alValidExt.Contains(Path.GetExtension(returnFile).ToLower()))
                    {
                        break;
                    }
                    else
                    {
                        // Invalid file extension
                        string strMsg = "";
                        // The warning depends on context: the generic text for imports, the decal
                        // text for DocType.Decal, and the link text otherwise.
                        if (bIsImport)
                        {
                            strMsg = LocalizedStrings.WrongFileExtMsg;
                        }
                        else if (DocType.Decal == doctype)
                        {
                            strMsg = LocalizedStrings.WrongDecalExtMsg;
                        }
                        else
                        {
                            strMsg = LocalizedStrings.WrongLinkExtMsg;
                        }
                        MessageBox.Show(DocStorage.Instance.AppWindow, strMsg, LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }
                }
                // Create you DS document
                oDoc = CreateDSDocument(doctype);
                // Store document path
                oDoc.WorkDirFilePath = returnFile;
                // Store PW Document ID
                oDoc.DocumentODMAID = returnId;
                oDoc.IsReadOnly = true;
                oDoc.IsRemote = true;
                return ErrStatus.OK;
            }
        }
		/// <summary>
		/// Get document type according to extension
		/// </summary>
		/// <param name="sExtension"></param>
		/// <returns></returns>
		public	DocType	GetTypeByExtension(string sExtension)
		{

			// Maps an extension to a DocType, ignoring case. The checks are separate ifs on
			// distinct extensions, so at most one matches: ".DWG" gives CADLink and ".zip" stays
			// Unknown. ".rvt" always gives Project, never RVTLink or CentralFile.
			string		ext = sExtension.ToLower();
			DocType		type=DocType.Unknown;

			if ( ext == ".rfa" )
				type = DocType.Family;

			if ( ext == ".rft" )
				type = DocType.FamilyTemplate;

			if ( ext == ".rvt" )
				type = DocType.Project;

			if ( ext == ".rte" )
				type = DocType.ProjTemplate;

			if ( ext == ".dwg"
				|| ext == ".dxf" 
				|| ext == ".dgn"
                || ext == ".sat"
                || ext == ".skp"
                )
				type = DocType.CADLink;

            if (ext == ".adsk")
                type = DocType.BuildingComp;

            if (ext == ".ifc"
                || ext == ".ifcxml"
                || ext == ".ifczip")
                type = DocType.IFC;

            if (ext == ".bmp"
                || ext == ".gif"
                || ext == ".jpeg"
                || ext == ".jpg"
                || ext == ".png"
                || ext == ".tif")
                type = DocType.Image;

            if (ext == ".lin")
                type = DocType.LinetypesFile;

            if (ext == ".pat")
                type = DocType.PatternsFile;

            if (ext == ".adstlib")
                type = DocType.LibraryFile;

            if (ext == ".xml")
                type = DocType.GbXML;

            if (ext == ".txt")
                type = DocType.TextFile;

            if (ext == ".dwf"
                || ext == ".dwfx")
                type = DocType.MarkupLink;

			return type;
		}		

		/// <summary>
		/// Get extensions by type
		/// </summary>
		/// <param name="doctype"></param>
		/// <returns></returns>
		private ArrayList GetExtensionsByType(DocType doctype)
		{
			// Allowed dotted extensions per type, used by SelectFileByTypeDialog. PDF and Image
			// share one list that includes ".pdf", and a type without a case gets an empty list.
			ArrayList	alExtensions = new ArrayList(0);

            switch (doctype)
            {
                case DocType.Project:
                    alExtensions.Add(".rvt");
                    break;
                case DocType.Family:
                    alExtensions.AddRange(new string[] { ".rfa", ".adsk" });
                    break;
                case DocType.ProjTemplate:
                    alExtensions.Add(".rte");
                    break;
                case DocType.FamilyTemplate:
                    alExtensions.Add(".rft");
                    break;
                case DocType.CADLink:
                    alExtensions.AddRange(new string[] { ".dwg", ".dxf", 
                        ".dgn", ".sat", ".skp" });
                    break;
                case DocType.PDF:
                case DocType.Image:
                    alExtensions.AddRange(new string[] { ".bmp", ".gif", 
                        ".jpg", ".jpeg", 
                        ".tif", ".png", ".pdf" });
                    break;
                case DocType.DGNSeed:
                    alExtensions.Add(".dgn");
                    break;
                case DocType.ExportLayers:
                    alExtensions.Add(".txt");
                    break;
                case DocType.TextFile:
                    alExtensions.Add(".txt");
                    break;
                case DocType.LinetypesFile:
                    alExtensions.Add(".lin");
                    break;
                case DocType.PatternsFile:
                    alExtensions.Add(".pat");
                    break;
                case DocType.LibraryFile:
                    alExtensions.Add(".adstlib");
                    break;
                case DocType.ImportView2D:
                    alExtensions.AddRange(new string[] { ".rvt", ".adsk" });
                    break;
                case DocType.GbXML:
                    alExtensions.Add(".xml");
                    break;
                case DocType.BuildingComp:
                    alExtensions.Add(".adsk");
                    break;
                case DocType.IFC:
                    alExtensions.Add(".ifc");
                    break;
                case DocType.ImportIFC:
                    alExtensions.Add(".txt");
                    break;
            }

			return alExtensions;
		}

		/// <summary>
		/// This function suggests reference type according to file extension
		/// </summary>
		/// <param name="sFilename"></param>
		private DocType GetReferenceTypeByFileName(string sFilename)
        {
            // The comparison is case-sensitive: only a lower-case ".rvt" gives RVTLink, and ".RVT"
            // or any other extension gives CADLink.
            if (Path.GetExtension(sFilename) == ".rvt")
                return (DocType.RVTLink);
            return (DocType.CADLink);
		}

		/// <summary>
		/// This function parses specified filters for save file dialog
		/// </summary>
        private bool ParseSaveFileDialogFilters(string sOriginalFileFilters, ref List<string> alDescr, ref List<string> alExt, bool bAllowProjectTemplateExt)
        {
            // Splits save-dialog filters such as "Project Files (*.rvt);Template (*.rte)" into
            // parallel description and extension lists. With bAllowProjectTemplateExt false the
            // ".rte" entry is skipped, and "*.*" entries are always skipped. Returns false when
            // nothing usable remains.
            if (String.IsNullOrEmpty(sOriginalFileFilters))
            {
                return false;
            }
            string[] sOptions = sOriginalFileFilters.Split(new char[] { ';'});
            foreach (var sOption in sOptions)
            {
                if (!String.IsNullOrEmpty(sOption))
                {
                    string sExt = "";
                    // The extension runs from the last "*." to the last ',' or, when there is
                    // none, the last ')': "Project Files (*.rvt)" gives ".rvt".
                    int iLastIndex = sOption.LastIndexOf("*.");
                    int iSeparator = sOption.LastIndexOf(',');
                    if(iSeparator == -1)
                    {
                        iSeparator = sOption.LastIndexOf(')');
                    }
                    sExt = sOption.Substring(iLastIndex + 1, iSeparator - iLastIndex - 1);
                    sExt = sExt.Trim().ToLower();

                    if ((".*" == sExt) || ((".rte" == sExt) && !bAllowProjectTemplateExt))
                    {
                        continue;
                    }

                    alExt.Add(sExt);
                    // The description is cut right after the extension and closed with ')':
                    // "Project Files (*.rvt) extra" becomes "Project Files (*.rvt)".
                    int nIndex = sOption.IndexOf(sExt);
                    string sDescr = sOption;
                    if (nIndex != -1)
                    {
                        sDescr = sOption.Remove(nIndex + sExt.Length) + ")";
                    }
                    alDescr.Add(sDescr);
                }
            }
            if ((alExt.Count == 0) || (alDescr.Count == 0))
            {
                return false;
            }
            // When there are exactly two entries with the same extension, ignoring case, the
            // second is dropped.
            if (alExt.Count == 2 && alExt[0].ToLower().Equals(alExt[1].ToLower()))
            {
                alExt.RemoveAt(1);
                alDescr.RemoveAt(1);
            }
            return true;
        }
 		/// <summary>
		/// Process saveas dialog
		/// </summary>
		/// <returns></returns> 
        public ErrStatus SaveAsDialog(ref DsDocument oRetDoc, string sCurrentFilePath, bool bIsWorkshared, string sDialogTitle, string sFileDialogFilters)
        {
            // Lets the user choose a server location and name for saving, then registers the
            // result as a new writable DsDocument. The dialog repeats, calling DeleteDocument on
            // each rejected path, until the name has an extension, does not start with a space,
            // uses an allowed extension, fits the workshared length limit and does not clash with
            // an existing type catalog.
            using (new Logger())
            {
                if (!IsConnected())
                {
                    return ErrStatus.OpenFromDisk;
                }

                List<string> alExt, alOfnFiles;
                // Filled by CheckWorksharedFileNameLength, which runs only for workshared files.
                long lMaxNameLength = 0;
                //Parse file filter string, obtain list of valid file extensions and convert list to array
                alExt = new List<string>(0);
                alOfnFiles = new List<string>(0);
                // RTE is not allowed for worksharing CF files.
                if (!ParseSaveFileDialogFilters(sFileDialogFilters, ref alOfnFiles, ref alExt, !bIsWorkshared))
                {
                    return ErrStatus.OpenFromDisk;
                }

                // The current path becomes the dialog's suggestion: a registered remote document
                // gives its working-directory path, anything else only its file name.
                DsDocument oCurDoc = GetDocumentByAppPath(sCurrentFilePath);
                if (oCurDoc != null)
                {
                    if (oCurDoc.IsRemote)
                    {
                        sCurrentFilePath = oCurDoc.WorkDirFilePath;
                    }
                }

                if (oCurDoc == null || !oCurDoc.IsRemote) //just remove the path as it points to local folder
                {
                    if (!String.IsNullOrEmpty(sCurrentFilePath))
                    {
                        sCurrentFilePath = Path.GetFileName(sCurrentFilePath);
                    }
                }

                string sRetVal;
                DocType eDocType;
                bool bIsOpenDialog;
                while (true)
                {
                    bIsOpenDialog = false;
                    sRetVal = "";
                    // A false return is Cancel; on success sRetVal holds the chosen path, which
                    // later becomes WorkDirFilePath.
                    if (!m_pProvider.SaveAsDialog(sCurrentFilePath, alExt.ToArray(), alOfnFiles.ToArray(), ref sRetVal, ref bIsOpenDialog))
                    {
                        return ErrStatus.Cancel;
                    }
                    if (bIsOpenDialog)
                    {
                        // Network path is returned
                        return ErrStatus.OpenFromDisk;
                    }
                    string sFileExt = Path.GetExtension(sRetVal).ToLower();
                    // A missing extension, or a file name starting with a space, is rejected with
                    // its own message.
                    if (String.IsNullOrEmpty(sFileExt) || Path.GetFileName(sRetVal).StartsWith(" "))
                    {
                        MessageBox.Show(DocStorage.Instance.AppWindow, LocalizedStrings.InvalidNameWarning, LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                        m_pProvider.DeleteDocument(sRetVal);
                        continue;
                    }
                    if (!alExt.Contains(sFileExt))
                    {
                        // Invalid file extension
                        MessageBox.Show(DocStorage.Instance.AppWindow, LocalizedStrings.WrongFileExtMsg, LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                        m_pProvider.DeleteDocument(sRetVal);
                        continue;
                    }
                    //Check file name for maximal length and show error message if maximal length is reached.
                    if (bIsWorkshared)
                    {
                        // lMaxNameLength is filled by the check and shown in the message, so the
                        // user sees the limit that applied.
                        if (!CheckWorksharedFileNameLength(sRetVal, ref lMaxNameLength))
                        {
                            MessageBox.Show(DocStorage.Instance.AppWindow, string.Format(LocalizedStrings.CFCreateError,
                                string.Format(LocalizedStrings.WorksharedFileNameTooLong, lMaxNameLength)), LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                            m_pProvider.DeleteDocument(sRetVal);
                            continue;
                        }
                    }
                    eDocType = GetTypeByExtension(sFileExt);

                    // Only families are checked for a type catalog clash; CanSaveTypeCatalogFile
                    // shows its own message.
                    if (DocType.Family == eDocType && !CanSaveTypeCatalogFile(sCurrentFilePath, sRetVal))
                    {
                        m_pProvider.DeleteDocument(sRetVal);
                        continue;
                    }
                    break;
                }
                // Create DS Document
                oRetDoc = CreateDSDocument(eDocType);
                // The new document is writable and marked new, with its ID looked up from the
                // chosen path.
                oRetDoc.WorkDirFilePath = sRetVal;
                oRetDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(sRetVal);
                oRetDoc.IsReadOnly = false;
                oRetDoc.IsNew = true;
                oRetDoc.IsRemote = true;
                // Fix - After app path was changed for new original document, 
                // existing temporary changed file appears in link.
                // It can't wait until change is recieved as Revit crashes upon freeing library.
                // So delete it
                File.Delete(oRetDoc.AppFilePath);

                return ErrStatus.OK;
            }
        }

        /// <summary>
        /// Lets the user choose a server path for a print output and registers it as a new writable
        /// document. sAppPath is both the suggested name and, on OK, the registered document's
        /// application path, and any existing file at that path is deleted. lFilterIndex goes to
        /// the dialog and comes back with the user's final choice.
        /// </summary>
        public ErrStatus PrintDocument(ref string sAppPath, string sFilters, ref uint lFilterIndex)
        {
            using (new Logger())
            {
                string sRetVal = "";
                bool bIsOpenDialog = false;

                if (!IsConnected())
                {
                    return ErrStatus.OpenFromDisk;
                }

                List<string> alExt = new List<string>();
                List<string> alDescr = new List<string>();

                foreach (var sFilter in sFilters.Split(';'))
                {
                    if (!String.IsNullOrEmpty(sFilter))
                    {
                        string sExt = "";
                        string sDescr = "";
                        // The same extraction as ParseSaveFileDialogFilters, without trimming or
                        // lower-casing: "PDF (*.pdf)" gives ".pdf".
                        int nIndexPoint = sFilter.LastIndexOf("*.");
                        int nIndexComma = sFilter.LastIndexOf(',');
                        if (-1 == nIndexComma)
                        {
                            nIndexComma = sFilter.LastIndexOf(')');
                        }
                        sExt = sFilter.Substring(nIndexPoint + 1, nIndexComma - nIndexPoint - 1);

                        if (".*" == sExt)
                        {
                            continue;
                        }

                        alExt.Add(sExt);

                        int nIndex = sFilter.IndexOf(sExt);
                        sDescr = sFilter;
                        if (-1 != nIndex)
                        {
                            sDescr = sFilter.Remove(nIndex + sExt.Length) + ")";
                        }
                        alDescr.Add(sDescr);
                    }
                }

                string sFileExt;
                while (true)
                {
                    sRetVal = "";
                    bIsOpenDialog = false;
                    // The same provider dialog as SaveAsDialog, with an extra filter-index
                    // argument passed by reference.
                    if (!m_pProvider.SaveAsDialog(sAppPath, alExt.ToArray(), alDescr.ToArray(), ref sRetVal, ref bIsOpenDialog, ref lFilterIndex))
                    {
                        return ErrStatus.Cancel;
                    }
                    if (bIsOpenDialog)
                    {
                        // Network path is returned
                        return ErrStatus.OpenFromDisk;
                    }
                    sFileExt = Path.GetExtension(sRetVal).ToLower();
                    if (String.IsNullOrEmpty(sFileExt))
                    {
                        MessageBox.Show(DocStorage.Instance.AppWindow, LocalizedStrings.InvalidNameWarning, LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        m_pProvider.DeleteDocument(sRetVal);
                        continue;
                    }
                    if (!alExt.Contains(sFileExt))
                    {
                        // Invalid file extension
                        MessageBox.Show(DocStorage.Instance.AppWindow, LocalizedStrings.WrongFileExtMsg, LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        m_pProvider.DeleteDocument(sRetVal);
                        continue;
                    }
                    break;
                }

                DocType eDocType = GetTypeByExtension(sFileExt);

                // Create DS Document
                DsDocument oRetDoc;

                oRetDoc = CreateDSDocument(eDocType);
                oRetDoc.WorkDirFilePath = sRetVal;
                oRetDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(sRetVal);
                oRetDoc.IsReadOnly = false;
                oRetDoc.IsNew = true;
                oRetDoc.IsRemote = true;
                // The caller receives the mapped-drive path of the new document.
                sAppPath = oRetDoc.AppFilePath;
                // Fix - After app path was changed for new original document, 
                // existing temporary changed file appears in link.
                // It can't wait until change is recieved as Revit crashes upon freeing library.
                // So delete it
                if (File.Exists(oRetDoc.AppFilePath))
                {
                    File.Delete(oRetDoc.AppFilePath);
                }

                return ErrStatus.OK;
            }
        }

		/// <summary>
		/// Username of current user
		/// </summary>
		public	string	UserName
		{
			get
			{
                // Reading the user name can trigger a login through IsConnected; without a
                // connection the result is empty.
                if (!IsConnected())
				{
					return "";
				}
				return m_pProvider.GetUserName();
			}
		}
        
		/// <summary>
		/// Resolve reflection loading of addins
		/// </summary>
		private Assembly CurrentDomain_AssemblyResolve(object sender, ResolveEventArgs args)
		{
			// Resolves two kinds of names. This assembly's own full or simple name returns this
			// assembly. Any name starting with the interop prefix loads the interop file from the
			// parent of this assembly's folder: from "A\B" the file loaded is
			// "A\pwintegrator.Interop.dll". All other names return null.
			if ( GetType().Assembly.GetName().FullName == args.Name || GetType().Assembly.GetName().Name == args.Name)
			{
				return GetType().Assembly;
			}
            if (args.Name.StartsWith(integratorInteropName))
            {
		        return Assembly.LoadFrom(Path.Combine(Directory.GetParent(Path.GetDirectoryName(GetType().Assembly.Location)).FullName, "pwintegrator.Interop.dll"));
			}
			return null;
		}

        /// <summary>
        /// Imports a local folder into the given PW folder path through the provider; returns false
        /// when no connection can be made.
        /// </summary>
        public bool ExportFolder(string sLocalPath, string sPWFolderPath)
        {
            if (!IsConnected())
            {
                return false;
            }
            return m_pProvider.ImportLocalFolderToPW(sPWFolderPath, sLocalPath);
        }
        //*************************************************************************
        //  Method: SelectFolder()
        //
        /// <summary>
        /// Shows PW folder selection dialog
        /// </summary>
        //*************************************************************************
        public ErrStatus SelectFolder(ref string sFolderODMAID, string sExtraBtnText)
        {
            // The provider's result is cast to ErrStatus, so the numeric values must line up.
            // sFolderODMAID is passed by reference and filled by the dialog.
            if (!IsConnected())
            {
                return ErrStatus.OpenFromDisk;
            }
            return (ErrStatus)m_pProvider.SelectFolder(ref sFolderODMAID, sExtraBtnText);
        }

        /// <summary>
        /// This and the following lookups return "" without a connection, the same value as an
        /// empty provider answer.
        /// </summary>
        public string GetFolderPath(string sFolderODMAID)
        {
            if (!IsConnected())
            {
                return "";
            }
            return m_pProvider.GetFolderPath(sFolderODMAID);
        }

        public string GetFolderMoniker(string sFolderODMAID)
        {
            if (!IsConnected())
            {
                return "";
            }
            return m_pProvider.GetFolderMoniker(sFolderODMAID);
        }

        public string GetDocumentMoniker(string sDocumentODMAID)
        {
            if (!IsConnected())
            {
                return "";
            }
            return m_pProvider.GetDocumentMoniker(sDocumentODMAID);
        }

       public string GetDocumentODMAID(string sLocalPath)
        {
            if (!IsConnected())
            {
                return "";
            }
            return m_pProvider.LocalPathToODMAID(sLocalPath);
        }

        public string TempDirectory()
        {
            // Creates a new folder under the system temp path, named by a fresh GUID, and returns
            // its path; "" when the temp path does not exist. Path.GetTempPath ends with a
            // separator, so plain concatenation gives a valid path.
            string sTempPath = Path.GetTempPath();
            if (!Directory.Exists(sTempPath))
            {
                return "";
            }
            sTempPath += Guid.NewGuid().ToString();
            if (Directory.CreateDirectory(sTempPath).Exists)
            {
                return sTempPath;
            }
            return "";
        }
                
        /// <summary>
        /// Produces a unique temporary file name with the base file's extension. GetTempFileName
        /// creates an empty file such as "C:\Temp\tmp1A2B.tmp", which is deleted, and
        /// "C:\Temp\tmp1A2B.rvt" is returned for a base "a.rvt". Since the file is gone, the name
        /// is no longer reserved on return.
        /// </summary>
        public string GetTempFilePath(string sBaseFilePath)
        {
            if (String.IsNullOrEmpty(sBaseFilePath))
            {
                return "";
            }

            // Generate file name
            string sFilePath = "";
            try
            {
                sFilePath = Path.GetTempFileName();
                File.Delete(sFilePath);
            }
            catch (Exception)
            {
                return "";
            }
            return Path.GetDirectoryName(sFilePath) + "\\" + Path.GetFileNameWithoutExtension(sFilePath) + Path.GetExtension(sBaseFilePath);
        }

        /// <summary>
        /// Decides how the host may treat a write to a permission data file. Untracked writes get
        /// AllowOpenIgnoreClose: not connected, a name not in PermissionFiles.Files, a path off the
        /// mapped drive, or no matching central file. A write to a central file's permission files
        /// gets DenyOpen or AllowOpenNotifyClose, depending on that file's state and whether its
        /// permission documents can be checked out.
        /// </summary>
        public PermResult HandleBeforeDatFilesModified(string sHandledFilePath)
        {
            // If not connected, allow modification without tracking
            if (!m_bIsConnected)
            {
                return PermResult.AllowOpenIgnoreClose;
            }

            bool bMatchPermName = false;
            // Names are matched by suffix on the lower-cased path, so the patterns in
            // PermissionFiles.Files must be lower case.
            foreach (var sPattern in PermissionFiles.Files)
            {
                if (sHandledFilePath.ToLower().EndsWith(sPattern))
                {
                    bMatchPermName = true;
                    break;
                }
            }
            if (!bMatchPermName)
            {
                return PermResult.AllowOpenIgnoreClose;
            }
            // Only files on the mapped drive letter can belong to a server central file.
            if (!IsPathStartsWithMapppedDrive(sHandledFilePath))
            {
                return PermResult.AllowOpenIgnoreClose;
            }

            foreach (DsDocument oDoc in m_htDocuments.Values)
            {
                // Verify if work dir of handled file equals to any PD work dir of CF
                if (DocType.CentralFile == oDoc.DocType)
                {
                    string sFolderPath = "";
                    try
                    {
                        // The folder of the FamilyPDFile permission document stands for the backup
                        // folder of all of a central file's permission documents. Any failure to
                        // read it is logged, and the write is allowed untracked.
                        sFolderPath = Path.GetDirectoryName((oDoc.PermissionDocs[(int)SortedPermissionFiles.FamilyPDFile] as DsDocument).AppFilePath);
                    }
                    catch (Exception)
                    {
                        Logger.WriteError("HandleBeforeDatFilesModified: Failed to obtain backup folder for " + sHandledFilePath);
                        return PermResult.AllowOpenIgnoreClose;
                    }
                    // Only a central file whose backup folder equals the handled file's folder,
                    // ignoring case, is considered further.
                    if (sFolderPath.ToLower() == Path.GetDirectoryName(sHandledFilePath).ToLower())
                    {
                        bool bFound = false;
                        foreach (DsDocument permDoc in oDoc.PermissionDocs)
                        {
                            string sPermFileName = Path.GetFileName(permDoc.WorkDirFilePath);
                            string sFileName = Path.GetFileNameWithoutExtension(oDoc.WorkDirFilePath) + "_" + Path.GetFileName(sHandledFilePath);
                            // Verifies if PD file name is equivalent to the expected name
                            if (sPermFileName.ToLower() == sFileName.ToLower())
                            {
                                bFound = true;
                                break;
                            }
                        }
                        // A file in the backup folder that is not one of this central file's
                        // permission documents is allowed untracked.
                        if (!bFound)
                        {
                            return PermResult.AllowOpenIgnoreClose; //unknown work dir related to PD
                        }

                        // DateTime ticks are 100 ns units, so the 10000000 added below is one
                        // second. Each warning box appears at most once per second per central
                        // file, while the timestamp is renewed on every denial.
                        long currentTicks = DateTime.Now.Ticks;

                        // Central file opened locally means that central file was checked out to allow modifying project in Revit. So just notify that file must be checked in later.
                        if (oDoc.IsOpenInRevit)
                        {
                            // With the central file open in the host, a read-only one refuses the
                            // write, and a writable one allows it and asks to be told about the
                            // close.
                            if (oDoc.IsReadOnly)
                            {
                                Logger.WriteWarning("PD " + sHandledFilePath + " is denied to modify because it is related to read-only CF open in Revit");
                                if (currentTicks > oDoc.LastPermissionFileCheckoutErrorTime + 10000000)
                                {
                                    MessageBox.Show(AppWindow, string.Format(LocalizedStrings.CFReadOnlyError, Path.GetFileName(oDoc.AppFilePath)), LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                }
                                oDoc.LastPermissionFileCheckoutErrorTime = DateTime.Now.Ticks;
                                return PermResult.DenyOpen;
                            }
                            Logger.WriteWarning("PD " + sHandledFilePath + " related to CF opened in Revit, ignored");
                            // Nothing is checked out for a central file open in the host.
                            return PermResult.AllowOpenNotifyClose;
                        }

                        // Local writing impossible, unable to update PW's central file - deny registering changes either way and return warning
                        if (!oDoc.IsWritable)
                        {
                            // A central file that cannot be updated on the server refuses the
                            // write, with the same once-per-second warning.
                            Logger.WriteWarning("PD " + sHandledFilePath + " is denied to modify because it is related to CF which can't be updated on server");
                            if (currentTicks > oDoc.LastPermissionFileCheckoutErrorTime + 10000000)
                            {
                                MessageBox.Show(AppWindow, string.Format(LocalizedStrings.CFCantBeWrittenError, Path.GetFileName(oDoc.AppFilePath)), 
                                LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                            }
                            oDoc.LastPermissionFileCheckoutErrorTime = DateTime.Now.Ticks;
                            return PermResult.DenyOpen;
                        }

                        //Permission documents aren't updating but checkout is required.
                        if (!oDoc.WritingPermissionDocuments && !oDoc.CheckingPermissionDocuments)
                        {
                            // Reached only while the central file is neither writing nor checking
                            // its permission documents. The access time is recorded here and again
                            // after a successful check-out.
                            oDoc.LastPermissionFileAccessTime = DateTime.Now.Ticks;
                            // Check if there already exists a thread for checking in and that another writing access is just to be granted.
                            if (!(oDoc.PermissionDocs[(int)SortedPermissionFiles.FamilyPDFile] as DsDocument).IsReadOnly
                                && oDoc.PermissionsCheckinThreadStarted)
                            {
                                // This branch and the next return the same result, so any running
                                // check-in thread means the write is allowed without a new
                                // check-out; only the log text differs.
                                Logger.WriteWarning("PD " + sHandledFilePath + " is already checked out");
                                return PermResult.AllowOpenNotifyClose;
                            }
                            else if (oDoc.PermissionsCheckinThreadStarted)
                            {
                                Logger.WriteWarning("PD " + sHandledFilePath + " not need to check out because check in thread is in progress");
                                return PermResult.AllowOpenNotifyClose;
                            }

                            // Checks out the permission documents. Success starts the check-in
                            // thread and allows the write; failure denies it.
                            ErrStatus res = oDoc.CheckoutPermissionDocuments();
                            currentTicks = DateTime.Now.Ticks;
                            if (res == ErrStatus.OK)
                            {
                                oDoc.LastPermissionFileAccessTime = DateTime.Now.Ticks;
                                oDoc.StartPermissionFileCheckInThread();
                                return PermResult.AllowOpenNotifyClose;
                            }
                            else
                            {
                                if (currentTicks > oDoc.LastPermissionFileCheckoutErrorTime + 10000000)
                                {
                                    // The message includes the owner name when one is returned.
                                    string sOwner = oDoc.GetPermissionDocumentsOwnerName();
                                    if (string.IsNullOrEmpty(sOwner))
                                    {
                                        // Display message "Unable to checkout permission documents for document sHandledFilePath"
                                        MessageBox.Show(AppWindow, string.Format(LocalizedStrings.UnableCheckoutPermissions, oDoc.AppFilePath),
                                            LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                    }
                                    else
                                    {
                                        MessageBox.Show(AppWindow, string.Format(LocalizedStrings.UnableCheckoutPermissionsWithUserName, oDoc.AppFilePath, sOwner),
                                            LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                                    }
                                }
                                Logger.WriteWarning("PD " + sHandledFilePath + " is denied to modify because it is locked on server");
                                oDoc.LastPermissionFileCheckoutErrorTime = DateTime.Now.Ticks;
                                return PermResult.DenyOpen;
                            }
                        }
                    }
                }
            }
            // Reached when no central file claims the handled file's folder, or when the matching
            // central file is in the middle of writing or checking its permission documents.
            return PermResult.AllowOpenIgnoreClose; //no work dir found
        }

        /// <summary>
        /// Passes straight through to the provider's FinishClosing.
        /// </summary>
        public bool FinishClosingAfterSaveAs()
        {
            return m_pProvider.FinishClosing();
        }      

        public string PWInstallPath
        {
            get { return m_pProvider.PWInstallPath; }
        }

        /// <summary>
        /// Reads the provider's IsUseCaptive flag.
        /// </summary>
        public bool IsUseCaptiveVar()
        {
            return m_pProvider.IsUseCaptive;
        }
        /// <summary>
        /// Opens linked Revit document as a separate project document.
        /// </summary>
        public ErrStatus OpenLink(DsDocument oMasterDoc, string sLocalLinkPath, ulong uiLinkID, bool bReadOnly, ref DsDocument oLinkDoc)
        {
            // Opens a linked file as a project document of its own. A registered document with the
            // same application path is reused, or the call returns OpenFromDisk when that document
            // is open in the host. The link must also be one of the master's server references,
            // otherwise OpenFromDisk. On success oLinkDoc holds the document, with the read-only
            // state the provider reports.
            using (new Logger())
            {
                // Find out if document is already opened
                oLinkDoc = null;
                foreach (DsDocument oDoc in m_htDocuments.Values)
                {
                    if (oDoc.AppFilePath.ToLower() == sLocalLinkPath.ToLower())
                    {
                        if (oDoc.IsOpenInRevit)
                        {
                            // Already open - don't allow double linking
                            return ErrStatus.OpenFromDisk;
                        }
                        else
                        {
                            oLinkDoc = oDoc;
                            break;
                        }
                    }
                }
                // For a local copy, links added locally that are not yet on the server open
                // through PrepareFileForOpening; other links are looked up on the central file
                // instead.
                if (DocType.LocalCopy == oMasterDoc.DocType)
                {
                    if (oMasterDoc.GetRefInfoFromLocalRefSetToAdd(uiLinkID) != null)
                    {
                        // The call is silent and bReadOnly picks the mode. PrepareFileForOpening
                        // assigns a newly created document to oLinkDoc, so a reused document found
                        // above is not kept on this path.
                        return PrepareFileForOpening(sLocalLinkPath, DocType.Project, ref oLinkDoc, true, bReadOnly, false);
                    }
                    else
                    {
                        oMasterDoc = oMasterDoc.CentralFile;
                    }
                }
                // The link ID is compared with the ElementID of each server reference of the
                // master.
                IDictionary<ulong, PWIntegratorNet.PWProvider.ReferenceInformation> dictionary = m_pProvider.GetDocumentReferences(oMasterDoc.DocumentODMAID);
                bool bFound = false;
                foreach (PWIntegratorNet.PWProvider.ReferenceInformation refInfo in dictionary.Values)
                {
                    if (uiLinkID == refInfo.ElementID)
                    {
                        bFound = true;
                        break;
                    }
                }
                if (!bFound)
                {
                    return ErrStatus.OpenFromDisk;
                }

                String sWorkDirFilePath = GetWorkDirPath(sLocalLinkPath, DocType.RVTLink);
                if (string.IsNullOrEmpty(sWorkDirFilePath))
                {
                    return ErrStatus.Fail;
                }
                // Open link as Revit Project document.
                bool bIsDocumentReadOnly = bReadOnly;
                // bIsDocumentReadOnly goes in as the requested mode and comes back with the
                // provider's value, which becomes oLinkDoc.IsReadOnly.
                if (!m_pProvider.OpenLinkAsNewDocument(oMasterDoc.WorkDirFilePath, sWorkDirFilePath, uiLinkID, ref bIsDocumentReadOnly))
                {
                    return ErrStatus.Fail;
                }
                // A reused document keeps its paths and ID; only a new one gets them set here.
                if (oLinkDoc == null)
                {
                    oLinkDoc = CreateDSDocument(DocType.Project);
                    // Store document path
                    oLinkDoc.WorkDirFilePath = sWorkDirFilePath;
                    // Store PW Document ID
                    oLinkDoc.DocumentODMAID = m_pProvider.LocalPathToODMAID(sWorkDirFilePath);
                    oLinkDoc.IsRemote = true;
                }
                oLinkDoc.IsReadOnly = bIsDocumentReadOnly;
                return ErrStatus.OK;
            }
        }

        /// <summary>
        /// Checks whether a workshared file name leaves room for the longest permission document
        /// name plus an underscore. Example: if the provider reports 256 and
        /// PermissionFiles.MaxFileNameLength were 20, the limit for Path.GetFileName(sFilePath) is
        /// 256 - 1 - 20 - 1 = 234. The limit is returned through lAllowedMaxFileName, except when
        /// the provider reports 1, which returns false before it is set.
        /// </summary>
        public bool CheckWorksharedFileNameLength(string sFilePath, ref long lAllowedMaxFileName)
        {
            long lMaxFileName = m_pProvider.GetMaxFileName();
            lMaxFileName--; // The max returned seems 1 byte higher than the real max length - fix it by decreasing by one.
            // Check maximal file name
            if (0 == lMaxFileName)
            {
                return false;
            }
            // Subtract permission document name length.
            lMaxFileName -= PermissionFiles.MaxFileNameLength;
            // Subtract separator length
            lMaxFileName -= "_".Length;
            lAllowedMaxFileName = lMaxFileName;
            if (lMaxFileName < Path.GetFileName(sFilePath).Length)
            {
                return false;
            }
            return true;
        }

        /// <summary>
        /// Opens a host path on the server without dialogs and registers it, or returns null when
        /// path translation or the open fails. Decals are set up as links through InitLink. Other
        /// types open read-only, or read-write in silent mode.
        /// </summary>
        public DsDocument OpenDocumentByAppPath(string sAppPath, DocType doctype, bool bAsReadOnly)
        {
            using (new Logger())
            {
                string sWorkDirPath = GetWorkDirPath(sAppPath, doctype);
                if (string.IsNullOrEmpty(sWorkDirPath))
                {
                    return null;
                }
                string sLocalPath = "";
                string sDocumentODMAID = "";
                bool bIsReadOnly = bAsReadOnly;
                bool bOpenResult = false;
                bool bCancelled = false;

                if (DocType.Decal == doctype)
                {
                    sDocumentODMAID = m_pProvider.LocalPathToODMAID(sWorkDirPath);
                    // For decals the ID is looked up first and InitLink supplies the local path;
                    // an empty path counts as failure.
                    sLocalPath = m_pProvider.InitLink(sDocumentODMAID);
                    if (!string.IsNullOrEmpty(sLocalPath))
                    {
                        bOpenResult = true;
                    }
                }
                else if (bAsReadOnly)
                {
                    // Only permission documents open with the permission flag set.
                    bOpenResult = OpenDocumentReadOnly(sWorkDirPath, ref sLocalPath, ref sDocumentODMAID, DocType.Permission == doctype);
                }
                else
                {
                    bOpenResult = OpenDocumentReadWrite(sWorkDirPath, ref sLocalPath, ref sDocumentODMAID, ref bIsReadOnly, true, ref bCancelled);
                }
                if (bOpenResult)
                {
                    // Create document and add it to hash table
                    DsDocument oDoc = CreateDSDocument(doctype);
                    // Store document path
                    oDoc.WorkDirFilePath = sLocalPath;
                    // Store PW Document ID
                    oDoc.DocumentODMAID = sDocumentODMAID;
                    oDoc.IsReadOnly = bIsReadOnly;
                    oDoc.IsRemote = true;

                    return oDoc;
                }
            }
            return null;
        }

        /// <summary>
        /// Shows a topic from the help file under the install path, with ".html" appended to the
        /// topic name and ApplicationHwnd as owner. A missing file shows an error box instead.
        /// </summary>
        public void ShowHelp(string sHelpTopicName)
        {
            string sHelpFilePath = PWInstallPath + HelpFileName;
            if (!File.Exists(sHelpFilePath))
            {
                System.Windows.Forms.MessageBox.Show(AppWindow, string.Format(LocalizedStrings.HelpFileNotFound, Path.GetFileName(sHelpFilePath)),
                    LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                return;
            }
            NativeMethods.HtmlHelp(DocStorage.ApplicationHwnd, sHelpFilePath, HH_DISPLAY_TOPIC, sHelpTopicName + ".html");
        }

        /// <summary>
        /// Win32 DefineDosDevice flags: 0 adds a definition and 2 removes one.
        /// </summary>
        private const uint DDD_REMOVE_DEFINITION=0x00000002;
        private const uint DDD_ADD_DEFINITION = 0x00000000;
        /// <summary>
        /// Due time passed to Timer.Change, which counts in milliseconds, so the reinit runs one
        /// second later.
        /// </summary>
        private const long REINIT_DELAY_TICKS = 1000;
        /// <summary>
        /// HtmlHelp command value that displays a topic.
        /// </summary>
        private const int HH_DISPLAY_TOPIC = 0x0000;
        /// <summary>
        /// Appended directly to PWInstallPath, so that path must not end with a backslash.
        /// </summary>
        private const string HelpFileName = "\\help\\PWExplorer.chm";
        /// <summary>
        /// Prefix compared with the requested name in CurrentDomain_AssemblyResolve. StartsWith
        /// also matches full names that carry version and culture.
        /// </summary>
        private const string integratorInteropName = "pwintegrator.Interop";

        /// <summary>
        /// One-shot timer started only by Provider_DDEOpenEvent, stopped by ReinitEventProcessor
        /// and disposed in Dispose.
        /// </summary>
        private System.Threading.Timer m_oReinitTimer;
        /// <summary>
        /// The callback delegate is kept in a field for as long as the timer exists.
        /// </summary>
        TimerCallback m_oReinitTimerDelegate;

        private PWIntegratorNet.PWProvider.DDEOpenEventHandler m_DDEOpenDelegate;
        private PWIntegratorNet.PWProvider.ReferenceChangedEventHandler m_ReferenceChangedDelegate;
        private PWIntegratorNet.PWProvider.ConnectionLostEventHandler m_ServerConnectionLostDelegate;
        private IWin32Window m_AppWindow;

        /// <summary>
        /// Set only by Instance, and never reset by Dispose or Uninitialize.
        /// </summary>
        private static DocStorage	m_oInstance=null;
        /// <summary>
        /// Window handle given to the provider at construction and used as the HtmlHelp owner; it
        /// must be set before Instance is first read.
        /// </summary>
        [SuppressMessage("Microsoft.Security", "CA2111:PointersShouldNotBeVisible")]
        public static IntPtr ApplicationHwnd = IntPtr.Zero;

        /// <summary>
        /// Finds the local copy whose central file is the given document, or whose central file
        /// owns it as a permission document; returns null when none does. CentralFile is read for
        /// every local copy in the table, so each one must have it set when this runs.
        /// </summary>
        private DsDocument GetLocalCopyDoc(DsDocument oWorksharedDoc)
        {
            foreach (DsDocument oLocalCopyDoc in m_htDocuments.Values)
            {
                if (DocType.LocalCopy == oLocalCopyDoc.DocType)
                {
                    if (oLocalCopyDoc.CentralFile.DocID == oWorksharedDoc.DocID)
                    {
                        return oLocalCopyDoc;
                    }
                    foreach (var oPD in oLocalCopyDoc.CentralFile.PermissionDocs)
                    {
                        if ((oPD as DsDocument).DocID == oWorksharedDoc.DocID)
                        {
                            return oLocalCopyDoc;
                        }
                    }
                }

            }
            return null;
        }
        /// <summary>
        /// True only when a login was recorded and the connection flag is still set, so a lost
        /// connection makes it false at once.
        /// </summary>
        public bool IsLoggedIn
        {
            get
            {
                return m_loginWasPerformed && m_bIsConnected;
            }
        }

        //If connection to PW is lost Login() must be performed again in order to obtain new connection instance
        void Provider_ServerConnectionLost(object sender, EventArgs e)
        {
            // Both flags must be cleared: with m_loginWasPerformed still true, Login would return
            // false without contacting the provider.
            m_bIsConnected = false;
            m_loginWasPerformed = false;
        }
        /// <summary>
        /// Refuses to save a family to a new name when the original has a type catalog beside it
        /// (same folder, same base name, ".txt") and the new name's catalog already has a server
        /// ID. For example, "a.rfa" with "a.txt" saved as "b.rfa" is refused when "b.txt" exists on
        /// the server. An empty original path always passes.
        /// </summary>
        private bool CanSaveTypeCatalogFile(string sOriginalFamilyPath, string sNewFamilyPath)
        {
            if (String.IsNullOrEmpty(sOriginalFamilyPath))
            {
                return true;
            }
            string sOriginalTypeCatalogFilePath = Path.Combine(Path.GetDirectoryName(sOriginalFamilyPath), Path.GetFileNameWithoutExtension(sOriginalFamilyPath) + ".txt");
            if (!File.Exists(sOriginalTypeCatalogFilePath))
            {
                return true;
            }
            string sNewTypeCatalogFilePath = Path.Combine(Path.GetDirectoryName(sNewFamilyPath), Path.GetFileNameWithoutExtension(sNewFamilyPath) + ".txt");
            if (!String.IsNullOrEmpty(m_pProvider.LocalPathToODMAID(sNewTypeCatalogFilePath)))
            {
                MessageBox.Show(AppWindow, string.Format(LocalizedStrings.TypeCatalogFileExistsError,Path.GetFileName(sNewTypeCatalogFilePath)), 
                    LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Error);
                return false;
            }
            return true;
        }

        //Returns the registry key used by PW
        public string PWRegistryKey
        {
            get
            {
                return m_pProvider.PWRegistryKey;
            }
        }

        /// <summary>
        /// Refreshes the local copy of a document given by its application path, returning false
        /// without a connection or a server ID. The path goes unchanged to GetDocumentODMAID,
        /// reached through DocStorage.Instance, which is this same singleton.
        /// </summary>
        public bool UpdateLocalCopyByAppPath(string sAppFilePath)
        {
            string odmaid = DocStorage.Instance.GetDocumentODMAID(sAppFilePath);
            if (!String.IsNullOrEmpty(odmaid))
            {
                string sWorkDirPath = "";
                return m_pProvider.UpdateLocalCopy(odmaid, ref sWorkDirPath, true);
            }
            return false;
        }
        /// <summary>
        /// Passes a feature command ID and file path to the provider unchanged.
        /// </summary>
        public void		RecordFeature( string sFeatureCommandID, string sLocalFilePath )
		{
			m_pProvider.RecordFeature( sFeatureCommandID, sLocalFilePath );
		}
		/// <summary>
		/// Write-only: the value goes straight to the provider and cannot be read back here.
		/// </summary>
		public string	ApplicationKey
		{
            set { m_pProvider.SetApplicationKey(value); }
		}

        /// <summary>
        /// Resolves a server ID to its local path through the provider, without any connection
        /// check.
        /// </summary>
        public string GetLocalPathByOdmaid(string odmaid)
        {
            return m_pProvider.ODMAIDToLocalPath(odmaid);
        }

        /// <summary>
        /// Hands the ID and read-only flag to the provider's DDE open entry point, with a null
        /// sender, in the same OpenEventArgs form that Provider_DDEOpenEvent receives.
        /// </summary>
        public void OpenDocumentInApplication(string odmaid, bool readOnly)
        {
            m_pProvider.OnDDEOpenDocument(null, new PWIntegratorNet.PWProvider.OpenEventArgs(odmaid, readOnly));
        }

        /// <summary>
        /// Resolves a local folder path to its server folder ID; returns "" without a connection.
        /// </summary>
        public string GetFolderODMAID(string sLocalFolderPath)
        {
            if (!IsConnected())
            {
                return "";
            }
            return m_pProvider.GetFolderODMAID(sLocalFolderPath);
        }
    }
}
