/*
 * Holds the process-wide state of a Revit integration with a document storage layer (the DS
 * types). That state is a lazily created singleton, the Revit application objects, native hook
 * pointers, documents being tracked, and many flags exposed through thin accessors. Construction
 * resets every field, creates a timer that stays idle until rearmed, and leaves the Revit API
 * context-switch event unset. StopRevitWorker uses WMI parent-process queries to end a worker
 * child process, but only when this process was launched by a process named pwc. RevitApp is the
 * Revit add-in entry: startup rejects other products and add-in ids and then hands initialization
 * to the singleton, and shutdown calls the singleton's Shutdown.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading;
using System.IO;
using System.Resources;
using System.Management;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Windows.Threading;

using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Autodesk.Revit.Attributes;

using RevitIntegrationUI;

using DelegateUpdatesAvailFromServer = DS.DocStorage.DelegateUpdatesAvailFromServer;
using FamilyReloadParams = DS.DocStorage.FamilyReloadParams;
using FamilyReloader = DS.DocStorage.FamilyReloader;

namespace PWRevitIntegr
{
    public partial class RevitPlugin
    {
        #region RevitPlugin_Fields
        RevitEventsMngr m_pRevitEventsMngr;
        RevitUI m_pUI;
        UIControlledApplication m_pCtrlApp;
        /// <summary>
        /// GetEventsInfo and GetApplication both return m_pApp; GetEventsInfoEx and
        /// GetUIApplication both return m_pUIApp.
        /// </summary>
        Autodesk.Revit.ApplicationServices.Application m_pApp;
        UIApplication m_pUIApp;
        Autodesk.Revit.DB.Document m_pSavedAsDoc;

        /// <summary>
        /// Raw pointers to native hook objects, which is why these fields and their accessors need
        /// an unsafe context. The constructor sets each one to null.
        /// </summary>
        unsafe StatusBarWorksetsHook* m_hStatusBarWorksetsHook;
        DS.DsDocument m_pDocCreatedFromOpenEvent;
        unsafe StatusBarEditRequestHook* m_hStatusBarEditRequestHook;
        ResourceSet m_pResSet;
        unsafe FileOpenHookHandler* m_hFileOpenHook;
        unsafe SaveOptionsHookHandler* m_hSaveOptionsHook;
        unsafe RevitWndHookHandler* m_hRevitWndHook;
        RevitRibbonHookHandler m_pRevitRibbonHook;
        /// <summary>
        /// Native handle values compared as plain numbers; IntPtr.Zero means none is recorded.
        /// </summary>
        IntPtr m_pClosingDocID;
        bool m_bSyncOnEvent;
        /// <summary>
        /// m_bOpenFirstTime is the only flag the constructor starts at true; all the others start
        /// false.
        /// </summary>
        bool m_bOpenFirstTime;
        bool m_bOpenLinkStarted;
        bool m_bIsRVTLinkCheckedOut; // indicates whether rvt link currently checked out
        bool m_bOpenFromDiskOrRecentListStarted;
        bool m_bIsReloadLaunched;
        bool m_bIsReloadRunFromSync;
        bool m_bUpdSerCopyInProg;
        bool m_bApplicationInitialized;

        IntPtr m_pCurDocAppID; // ID of currently changed revit document
        DS.DsDocument m_pSavingDoc;
        DS.DsDocument m_pOpeningDoc;
        DS.DsDocument m_pDocumentWhereReferenceChanged;
        DS.DsDocument m_pLocalCopyDocumentWhereReferenceChanged;
        DS.DsDocument m_pDocumentWhereReferenceChanged2;
        AppWindow m_pAppWindow;
        bool m_bCommandInProgress;
        DS.DsDocument m_pDDEDoc;
        bool m_bDoReload;
        bool m_bDoNotPerformOpenCloseEvents;
        string m_sResolveLinksDialogPresentDocument;
        /// <summary>
        /// The constructor creates only m_sUpdatedRefsPath as an empty list; m_listUpdatedLinks and
        /// m_pUpdatedIFCLinks keep their default null until assigned.
        /// </summary>
        List<string> m_sUpdatedRefsPath;
        List<string> m_listUpdatedLinks;

        unsafe ElementBorrowingHookHandler* m_ElementBorrowingHook;

        // variables for events handling from DocStorage
        DS.DocStorage.WorksharedFileChangedEventHandler m_pWorksharedFileChangedDelegate;
        /// <summary>
        /// Holding these delegates in fields keeps the handler instances reachable for as long as
        /// the plugin object lives.
        /// </summary>
        DS.DocStorage.WorksharedFileLockedEventHandler m_pWorksharedFileLockedDelegate;
        DS.DocStorage.OpenDocFromPWEventHandler m_pOpenDocFromPWDelegate;
        DS.DocStorage.ReferencesChangedEventHandler m_pReferencesChangedDelegate;

        string m_sOrigSaveAsPath;

        unsafe RenderPaletteHookHandler* m_hRenderHookHandler;

        bool m_bNeedToReloadFamilies;
        bool m_bCheckReloadFamilies;
        unsafe ProjectBrowserHookInstaller* m_hProjectBrowserHookInstaller;
        /// <summary>
        /// Exposed read-only through MainThreadDispatcher; the constructor does not set it.
        /// </summary>
        Dispatcher m_pMainThreadDispatcher;

        EventHandler m_pValidateRibbonStateDelegate;

        bool m_bIsLastSynchOperationSuccessful;
        bool m_bIsCommandFailed;
        bool m_bIsLastOpenOperationSuccessful;

        /// <summary>
        /// Created disarmed by the constructor. It only fires after something calls Change with a
        /// finite due time.
        /// </summary>
        System.Threading.Timer m_pPostInitTimer;
        TimerCallback m_pPostInitTimerDelegate;

        string m_sDelayedOpenDocumentPath;

        List<Link> m_pUpdatedIFCLinks;
        string m_sIFCLinksMasterPath;

        #endregion

        /// <summary>
        /// Singleton storage, filled on the first read of Instance.
        /// </summary>
        private static RevitPlugin m_pInstance = null;

        /// <summary>
        /// Builds the single RevitPlugin on first access. If the constructor throws, the message is
        /// traced, null is returned and m_pInstance stays null, so the next access tries
        /// construction again. Callers must therefore check for null, as RevitApp does.
        /// </summary>
        internal static RevitPlugin Instance
        {
            get
            {
                Exception tmpEx = null;

                try
                {
                    if (null == m_pInstance)
                    {
                        m_pInstance = new RevitPlugin();
                    }
                }
                catch (Exception e)
                {
                    tmpEx = e;

                    Trace.WriteLine("PW Revit plugin instance can't be created:" + tmpEx.Message);

                    return null;
                }

                return m_pInstance;
            }
        }

        #region internal accessors
        internal RevitEventsMngr GetEventsMngr()
        {
            return m_pRevitEventsMngr;
        }

        internal UIControlledApplication GetCtrlApp()
        {
            return m_pCtrlApp;
        }

        /// <summary>
        /// Returns the same object as GetApplication.
        /// </summary>
        internal Autodesk.Revit.ApplicationServices.Application GetEventsInfo()
        {
            return m_pApp;
        }

        /// <summary>
        /// Returns the same object as GetUIApplication.
        /// </summary>
        internal UIApplication GetEventsInfoEx()
        {
            return m_pUIApp;
        }

        internal ResourceSet GetResources()
        {
            return m_pResSet;
        }

        internal unsafe FileOpenHookHandler* GetFileOpenHandler()
        {
            return m_hFileOpenHook;
        }

        internal unsafe SaveOptionsHookHandler* GetSaveOptionsHandler()
        {
            return m_hSaveOptionsHook;
        }

        internal unsafe RevitWndHookHandler* GetRevitWndHandler()
        {
            return m_hRevitWndHook;
        }

        internal unsafe RenderPaletteHookHandler* GetRenderHookHandler()
        {
            return m_hRenderHookHandler;
        }

        internal RevitRibbonHookHandler GetRevitRibbonHandler()
        {
            return m_pRevitRibbonHook;
        }

        internal unsafe ProjectBrowserHookInstaller* GetProjectBrowserHookInstaller()
        {
            return m_hProjectBrowserHookInstaller;
        }

        internal IntPtr ClosingDocID
        {
            get
            {
                return m_pClosingDocID;
            }
            set
            {
                m_pClosingDocID = value;
            }
        }

        internal bool SyncOnEvent
        {
            // U1 marshaling passes the bool as a single byte to native callers instead of the
            // default four-byte Win32 BOOL. The same attribute pair is used on every bool accessor
            // below.
            [return: MarshalAsAttribute(UnmanagedType.U1)]
            get
            {
                return m_bSyncOnEvent;
            }
            [param: MarshalAsAttribute(UnmanagedType.U1)]
            set
            {
                m_bSyncOnEvent = value;
            }
        }

        internal bool OpenFirstTime
        {
            [return: MarshalAsAttribute(UnmanagedType.U1)]
            get
            {
                return m_bOpenFirstTime;
            }
            [param: MarshalAsAttribute(UnmanagedType.U1)]
            set
            {
                m_bOpenFirstTime = value;
            }
        }

        internal bool OpenLinkStarted
        {
            [return: MarshalAsAttribute(UnmanagedType.U1)]
            get
            {
                return m_bOpenLinkStarted;
            }
            [param: MarshalAsAttribute(UnmanagedType.U1)]
            set
            {
                m_bOpenLinkStarted = value;
            }
        }

        internal bool RVTLinkCheckedOut
        {
            [return: MarshalAsAttribute(UnmanagedType.U1)]
            get
            {
                return m_bIsRVTLinkCheckedOut;
            }
            [param: MarshalAsAttribute(UnmanagedType.U1)]
            set
            {
                m_bIsRVTLinkCheckedOut = value;
            }
        }

        internal Autodesk.Revit.DB.Document SavedAsDoc
        {
            get
            {
                return m_pSavedAsDoc;
            }
            set
            {
                m_pSavedAsDoc = value;
            }
        }

        internal bool OpenFromDiskOrRecentListStarted
        {
            [return: MarshalAsAttribute(UnmanagedType.U1)]
            get
            {
                return m_bOpenFromDiskOrRecentListStarted;
            }
            [param: MarshalAsAttribute(UnmanagedType.U1)]
            set
            {
                m_bOpenFromDiskOrRecentListStarted = value;
            }
        }

        internal bool IsReloadLaunched
        {
            [return: MarshalAsAttribute(UnmanagedType.U1)]
            get
            {
                return m_bIsReloadLaunched;
            }
            [param: MarshalAsAttribute(UnmanagedType.U1)]
            set
            {
                m_bIsReloadLaunched = value;
            }
        }


        internal IntPtr CurDocAppID
        {
            get
            {
                return m_pCurDocAppID;
            }
            set
            {
                m_pCurDocAppID = value;
            }
        }

        /// <summary>
        /// The constructor leaves m_pUI at its default null.
        /// </summary>
        internal RevitUI UI
        {
            get
            {
                return m_pUI;
            }
        }

        internal bool ReloadRunFromSync
        {
            [return: MarshalAsAttribute(UnmanagedType.U1)]
            get
            {
                return m_bIsReloadRunFromSync;
            }
            [param: MarshalAsAttribute(UnmanagedType.U1)]
            set
            {
                m_bIsReloadRunFromSync = value;
            }
        }

        internal bool CommandInProgress
        {
            [return: MarshalAsAttribute(UnmanagedType.U1)]
            get
            {
                return m_bCommandInProgress;
            }
            [param: MarshalAsAttribute(UnmanagedType.U1)]
            set
            {
                m_bCommandInProgress = value;
            }
        }

        internal string ResolveLinksDialogPresentDocument
        {
            get
            {
                return m_sResolveLinksDialogPresentDocument;
            }
            set
            {
                m_sResolveLinksDialogPresentDocument = value;
            }
        }

        internal bool DoNotPerformOpenCloseEvents
        {
            [return: MarshalAsAttribute(UnmanagedType.U1)]
            get
            {
                return m_bDoNotPerformOpenCloseEvents;
            }
            [param: MarshalAsAttribute(UnmanagedType.U1)]
            set
            {
                m_bDoNotPerformOpenCloseEvents = value;
            }
        }

        internal bool UpdateServerCopyInProgress
        {
            [return: MarshalAsAttribute(UnmanagedType.U1)]
            get
            {
                return m_bUpdSerCopyInProg;
            }
            [param: MarshalAsAttribute(UnmanagedType.U1)]
            set
            {
                m_bUpdSerCopyInProg = value;
            }
        }

        /// <summary>
        /// Read-only here; the constructor sets it to null.
        /// </summary>
        internal DS.DsDocument DDEDoc
        {
            get
            {
                return m_pDDEDoc;
            }
        }

        internal string OrigSaveAsPath
        {
            get
            {
                return m_sOrigSaveAsPath;
            }
            set
            {
                m_sOrigSaveAsPath = value;
            }
        }
        #endregion

        #region internal methods

        internal DS.DsDocument GetSavingDoc()
        {
            return m_pSavingDoc;
        }

        internal DS.DsDocument GetOpeningDoc()
        {
            return m_pOpeningDoc;
        }

        internal Autodesk.Revit.ApplicationServices.Application GetApplication()
        {
            return m_pApp;
        }

        internal UIApplication GetUIApplication()
        {
            return m_pUIApp;
        }

        internal DS.DsDocument DocumentCreatedFromOpenEvent
        {
            get
            {
                return m_pDocCreatedFromOpenEvent;
            }
            set
            {
                m_pDocCreatedFromOpenEvent = value;
            }
        }

        internal AppWindow GetAppWindow()
        {
            return m_pAppWindow;
        }

        /// <summary>
        /// Shows one warning box that lists only the file names of the changed references; an empty
        /// list shows nothing. For "C:\a\x.rvt" and "C:\b\y.rvt" the text is the localized header,
        /// then " - x.rvt" and " - y.rvt", each followed by "\n\r".
        /// </summary>
        internal void ShowChangedReferences(List<string> referenceDocuments)
        {
            if (referenceDocuments.Count > 0)
            {
                string message = DS.LocalizedStrings.ReferenceDocumentsModified;
                message += "\n\r";

                foreach (string doc in referenceDocuments)
                {
                    string name = Path.GetFileName(doc);
                    message += " - " + name;
                    message += "\n\r";
                }

                // The owner comes from the singleton rather than this, so the box is modal to that
                // application window.
                MessageBox.Show(RevitPlugin.Instance.m_pAppWindow, message, DS.LocalizedStrings.GeneralDlgTitle, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
            }
        }

        internal unsafe ElementBorrowingHookHandler* ElementBorrowingHook()
        {
            return m_ElementBorrowingHook;
        }

        internal List<string> UpdatedLinks
        {
            get
            {
                return m_listUpdatedLinks;
            }
            set
            {
                m_listUpdatedLinks = value;
            }
        }

        internal bool NeedToReloadFamilies
        {
            [return: MarshalAsAttribute(UnmanagedType.U1)]
            get
            {
                return m_bNeedToReloadFamilies;
            }
            [param: MarshalAsAttribute(UnmanagedType.U1)]
            set
            {
                m_bNeedToReloadFamilies = value;
            }
        }

        internal bool CheckReloadFamilies
        {
            [return: MarshalAsAttribute(UnmanagedType.U1)]
            get
            {
                return m_bCheckReloadFamilies;
            }
            [param: MarshalAsAttribute(UnmanagedType.U1)]
            set
            {
                m_bCheckReloadFamilies = value;
            }
        }

        internal DS.DsDocument DocumentWhereReferenceChanged
        {
            get
            {
                return m_pDocumentWhereReferenceChanged;
            }
            set
            {
                m_pDocumentWhereReferenceChanged = value;
            }
        }

        internal DS.DsDocument DocumentWhereReferenceChanged2
        {
            get
            {
                return m_pDocumentWhereReferenceChanged2;
            }
            set
            {
                m_pDocumentWhereReferenceChanged2 = value;
            }
        }

        internal Dispatcher MainThreadDispatcher
        {
            get
            {
                return m_pMainThreadDispatcher;
            }
        }

        internal bool IsLastSynchOperationSuccessful
        {
            [return: MarshalAsAttribute(UnmanagedType.U1)]
            get
            {
                return m_bIsLastSynchOperationSuccessful;
            }
            [param: MarshalAsAttribute(UnmanagedType.U1)]
            set
            {
                m_bIsLastSynchOperationSuccessful = value;
            }
        }

        internal bool IsCommandFailed
        {
            [return: MarshalAsAttribute(UnmanagedType.U1)]
            get
            {
                return m_bIsCommandFailed;
            }
            [param: MarshalAsAttribute(UnmanagedType.U1)]
            set
            {
                m_bIsCommandFailed = value;
            }
        }

        internal bool ApplicationInitialized
        {
            [return: MarshalAsAttribute(UnmanagedType.U1)]
            get
            {
                return m_bApplicationInitialized;
            }
            [param: MarshalAsAttribute(UnmanagedType.U1)]
            set
            {
                m_bApplicationInitialized = value;
            }
        }

        internal string DelayedOpenDocumentPath
        {
            get
            {
                return m_sDelayedOpenDocumentPath;
            }
            set
            {
                m_sDelayedOpenDocumentPath = value;
            }
        }

        internal bool IsLastOpenOperationSuccessful
        {
            [return: MarshalAsAttribute(UnmanagedType.U1)]
            get
            {
                return m_bIsLastOpenOperationSuccessful;
            }
            [param: MarshalAsAttribute(UnmanagedType.U1)]
            set
            {
                m_bIsLastOpenOperationSuccessful = value;
            }
        }

        /// <summary>
        /// Getter only. The constructor never creates this list, so it is null until the field is
        /// assigned.
        /// </summary>
        internal List<Link> UpdatedIFCLinks
        {
            get
            {
                return m_pUpdatedIFCLinks;
            }
        }

        internal string IFCLinksMasterPath
        {
            get
            {
                return m_sIFCLinksMasterPath;
            }
            set
            {
                m_sIFCLinksMasterPath = value;
            }
        }

        /// <summary>
        /// Exposed so callers can arm the timer with Change; PostInitProc disarms it again on its
        /// first run.
        /// </summary>
        internal System.Threading.Timer PostInitTimer
        {
            get
            {
                return m_pPostInitTimer;
            }
        }

        /// <summary>
        /// Auto-property. The constructor sets it to false; HandleExportEvent below is never set
        /// there and so also starts false.
        /// </summary>
        internal bool DoNotPerformShowDlgEvent
        {
            [return: MarshalAsAttribute(UnmanagedType.U1)]
            get;
            [param: MarshalAsAttribute(UnmanagedType.U1)]
            set;
        }

        internal bool HandleExportEvent
        {
            [return: MarshalAsAttribute(UnmanagedType.U1)]
            get;
            [param: MarshalAsAttribute(UnmanagedType.U1)]
            set;
        }
        #endregion

        #region Constructor
        /// <summary>
        /// Private, so the only way to get an instance is through Instance.
        /// </summary>
        unsafe RevitPlugin()
        {
            m_pRevitEventsMngr = null;
            m_pCtrlApp = null;
            m_pApp = null;
            m_pUIApp = null;
            m_pSavedAsDoc = null;
            m_hStatusBarWorksetsHook = null;
            m_pDocCreatedFromOpenEvent = null;
            m_hStatusBarEditRequestHook = null;
            m_pResSet = null;
            m_hFileOpenHook = null;
            m_hSaveOptionsHook = null;
            m_pSavingDoc = null;
            m_pOpeningDoc = null;
            m_pAppWindow = null;
            m_hRevitWndHook = null;
            m_pCurDocAppID = IntPtr.Zero;
            m_bIsReloadRunFromSync = false;
            m_bUpdSerCopyInProg = false;
            m_bCommandInProgress = false;
            m_pClosingDocID = IntPtr.Zero;
            m_bSyncOnEvent = false;
            m_pRevitRibbonHook = null;
            m_bOpenFirstTime = true;
            m_bOpenLinkStarted = false;
            m_bIsRVTLinkCheckedOut = false;
            m_bOpenFromDiskOrRecentListStarted = false;
            m_bIsReloadLaunched = false;

            m_pDDEDoc = null;
            m_pDocumentWhereReferenceChanged = null;
            m_pLocalCopyDocumentWhereReferenceChanged = null;
            m_pDocumentWhereReferenceChanged2 = null;
            m_sOrigSaveAsPath = null;
            m_bDoReload = false;
            m_bNeedToReloadFamilies = false;
            m_bCheckReloadFamilies = false;
            m_bDoNotPerformOpenCloseEvents = false;
            m_sResolveLinksDialogPresentDocument = null;

            m_sUpdatedRefsPath = new List<string>(0);

            // A due time and period of -1 (Timeout.Infinite) create the timer without starting it.
            // The callback delegate is also held in a field next to the timer.
            m_pPostInitTimerDelegate = new TimerCallback(PostInitProc);
            m_pPostInitTimer = new System.Threading.Timer(m_pPostInitTimerDelegate, null, -1, -1);

            m_bApplicationInitialized = false;
            m_pRevitAPIContextSwitcher = null;
            DoNotPerformShowDlgEvent = false;

            // Starts as an empty string, unlike the other path fields, which start null.
            m_sDelayedOpenDocumentPath = "";
        }
        /// <summary>
        /// Runs on a thread-pool thread. It first disarms the timer with -1, -1, so a periodic
        /// Change runs the update only once, and then refreshes the shared parameters file.
        /// </summary>
        void PostInitProc(System.Object pStateInfo)
        {
            m_pPostInitTimer.Change(-1, -1);
            {
                Utils.UpdateSharedParametersFile(true);
            }
        }

        /// <summary>
        /// Kills at most one worker process: the first process named
        /// Constants.RevitWorkerProcessName whose parent id equals this process's id. It does so
        /// only when this process's own parent, lowercased, is named pwc. It does nothing if WMI
        /// returns no row for the current process.
        /// </summary>
        void StopRevitWorker()
        {
            ManagementObjectCollection.ManagementObjectEnumerator wmiEnum = null;
            ManagementObjectCollection moCollection = null;
            ManagementObjectSearcher searcher = null;
            Process currProcess = null;

            try
            {
                currProcess = Process.GetCurrentProcess();
                // WMI query reading the parent process id of the current process from
                // Win32_Process.
                searcher = new ManagementObjectSearcher("select " + Constants.ParentProcessID +
                                                         " from Win32_Process where ProcessId=" + currProcess.Id);
                moCollection = searcher.Get();

                if (0 != moCollection.Count)
                {
                    using (ManagementObjectCollection.ManagementObjectEnumerator moEnum = moCollection.GetEnumerator())
                    {
                        ManagementObject wmiProcessorObject = null;
                        Process parentProcess = null;

                        // Only the first row is read. If the parent has already exited,
                        // GetProcessById throws and the catch below handles it.
                        if (moEnum.MoveNext())
                        {
                            wmiProcessorObject = (ManagementObject)moEnum.Current;
                            parentProcess = Process.GetProcessById(int.Parse(wmiProcessorObject[Constants.ParentProcessID].ToString()));

                            if ("pwc" != parentProcess.ProcessName.ToLower())
                            {
                                return;
                            }
                        }
                    }

                    // Workers are first found by name and then filtered by parent id, so one
                    // started by another Revit instance is left alone. The same searcher is reused
                    // with a new query for each candidate.
                    Process[] workerProcs = Process.GetProcessesByName(Constants.RevitWorkerProcessName);
                    foreach (Process theProc in workerProcs)
                    {
                        searcher.Query.QueryString = "select " + Constants.ParentProcessID +
                                                     " from Win32_Process where ProcessId=" + theProc.Id;
                        moCollection = searcher.Get();

                        using (wmiEnum = moCollection.GetEnumerator())
                        {
                            while (wmiEnum.MoveNext())
                            {
                                ManagementObject wmiProcessorObject = (ManagementObject)wmiEnum.Current;

                                if (int.Parse(wmiProcessorObject[Constants.ParentProcessID].ToString()) == currProcess.Id)
                                {
                                    theProc.Kill();
                                    // Waiting for exit means the worker is gone when the method
                                    // returns; the return then stops after the first match.
                                    theProc.WaitForExit();

                                    Trace.WriteLine("RevitWorker process stopped");

                                    return;
                                }
                            }
                        }

                    }
                }
            }
            catch (Exception ex)
            {
                // Any WMI, parsing or process failure is only traced, so the method never throws
                // to its caller.
                Trace.WriteLine("Cannot stop RevitWorker process: " + ex.Message);
            }
        }
        #endregion

        /// <summary>
        /// Revit API context switcher external event handler
        /// </summary>
        class RevitAPIContextSwitcher : IExternalEventHandler
        {
            /// <summary>
            /// Revit calls this in a valid API context after the owning ExternalEvent is raised. It
            /// forwards to ProcessReferenceChanged with a null argument.
            /// </summary>
            public void Execute(UIApplication pUIApp)
            {
                RevitPlugin.Instance.ProcessReferenceChanged(null);
            }

            /// <summary>
            /// Revit API context switcher external event handler name
            /// </summary>
            public string GetName()
            {
                return "PW_RevitAPIContextSwitcher";
            }
        }
        /// <summary>
        /// Holds the ExternalEvent that drives the handler above; the constructor sets it to null.
        /// </summary>
        ExternalEvent m_pRevitAPIContextSwitcher;
    }

    /// <summary>
    /// Revit API attributes: manual transaction and regeneration modes, and no command data written
    /// to the journal.
    /// </summary>
    [TransactionAttribute(TransactionMode.Manual)]
    [JournalingAttribute(JournalingMode.NoCommandData)]
    [RegenerationAttribute(RegenerationOption.Manual)]
    public class RevitApp : IExternalApplication
    {
        #region IExternalApplication members
        /// <summary>
        /// Delaration of implementing IExternalApplication interface method
        /// The method is identified by Revit as one of the startup methods of PW external plugin 
        /// </summary>
        public Result OnStartup(UIControlledApplication pApplication)
        {
            Exception tmpEx = null;

            ActiveAddInId m_pActiveID = pApplication.ActiveAddInId;

            Guid m_id = m_pActiveID.GetGUID();

            // Both the add-in GUID string and Constants.OB_ADDINID are lowercased before
            // comparing, so case in the constant does not matter.
            string id = m_id.ToString().ToLower();

            // Returns Cancelled rather than Failed for any product type other than Revit, or when
            // the active add-in id differs from OB_ADDINID.
            if (pApplication.ControlledApplication.Product != ProductType.Revit ||
                Constants.OB_ADDINID.ToLower() != id)
            {
                Trace.WriteLine("Add-in " + m_pActiveID.GetAddInName() + " is for another Revit vertical, loading aborted");
                return Result.Cancelled;
            }

            try
            {
                // A false result from Initialize, including when the singleton cannot be built,
                // reports Failed. An exception is traced and also reports Failed.
                if (!Initialize(pApplication))
                {
                    Trace.WriteLine("PW Revit application init failed");
                    return Result.Failed;
                }
            }
            catch (Exception ex)
            {
                tmpEx = ex;

                Trace.WriteLine("PW Revit application can't be loaded:" + tmpEx.Message);

                return Result.Failed;
            }

            return Result.Succeeded;
        }

        /// <summary>
        /// Delaration of implementing IExternalApplication interface method
        /// The method is identified by Revit as one of the shut down methods of PW external plugin 
        /// </summary>
        public Result OnShutdown(UIControlledApplication pApplication)
        {
            // Reading Instance builds the singleton if it does not exist yet, so this check is
            // false only when construction throws.
            if (null != RevitPlugin.Instance)
            {
                RevitPlugin.Instance.Shutdown();
            }

            return Result.Succeeded;
        }

        /// <summary>
        /// The bool result is marshaled as one byte. It returns false when no singleton can be
        /// built, and otherwise the singleton's own Initialize result.
        /// </summary>
        [return: MarshalAsAttribute(UnmanagedType.U1)]
        bool Initialize(UIControlledApplication pApplication)
        {
            if (null == RevitPlugin.Instance)
            {
                return false;
            }

            return RevitPlugin.Instance.Initialize(pApplication);
        }
        #endregion
    }
}
