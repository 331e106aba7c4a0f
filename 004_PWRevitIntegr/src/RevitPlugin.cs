/*
 * Holds the plugin's process-wide state in a lazily created singleton. That state covers the Revit
 * application objects, pointers to native hook handlers, the documents being opened, saved or
 * reloaded, and flags that track which file operation is in progress. Most members are plain
 * accessors, so other classes coordinate by setting and reading these flags and documents. The
 * private constructor puts every field into a known starting state and prepares a disarmed timer
 * whose callback refreshes the shared parameters file. ShowChangedReferences reports modified
 * reference documents to the user in a warning box.
 */
#region Namespaces
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Resources;
using System.Windows.Threading;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using Form1 = System.Windows.Forms.Form;
using Control1 = System.Windows.Forms.Control;
#endregion

namespace PWRevitIntegr
{
    public class RevitPlugin
    {
        #region Class Implementation

        /// <summary>
        /// Singleton storage; stays null until Instance succeeds in constructing the object.
        /// </summary>
        static RevitPlugin m_pInstance = null;

        /// <summary>
        /// Creates the instance on first access. If the constructor throws, the message goes to
        /// trace output and null is returned. m_pInstance stays null in that case, so the next
        /// access tries construction again, and callers such as RevitApp must check for null.
        /// </summary>
        internal static RevitPlugin Instance
        {
            get
            {
                Exception excp = null;

                try
                {
                    if (null == m_pInstance)
                        m_pInstance = new RevitPlugin();
                }
                catch (Exception e)
                {
                    excp = e;
                    System.Diagnostics.Trace.WriteLine("PW Revit plugin instance can't be created:" + excp.Message);
                    return null;
                }

                return m_pInstance;
            }
        }
        #endregion

        #region Fields

        #region Delegates
        delegate void ProcessReferenceChangedDelegate(Object state);
        #endregion

        /// <summary>
        /// Revit application objects. The constructor sets them to null, and they stay null until
        /// assigned.
        /// </summary>
        RevitEventsMngr m_pRevitEventsMngr;
        RevitUI m_pUI;
        Autodesk.Revit.UI.UIControlledApplication m_pCtrlApp;
        Autodesk.Revit.ApplicationServices.Application m_pApp;
        Autodesk.Revit.UI.UIApplication m_pUIApp;
        Autodesk.Revit.DB.Document m_pSavedAsDoc;
        /// <summary>
        /// Raw pointers to native hook handler structures. The garbage collector neither tracks nor
        /// frees the memory they point to.
        /// </summary>
        unsafe StatusBarWorksetsHook* m_hStatusBarWorksetsHook;
        DocumentStorage.DsDocument m_pDocCreatedFromOpenEvent;
        unsafe StatusBarEditRequestHook* m_hStatusBarEditRequestHook;
        ResourceSet m_pResSet;
        unsafe FileOpenHookHandler* m_hFileOpenHook;
        unsafe SaveOptionsHookHandler* m_hSaveOptionsHook;
        unsafe RevitWndHookHandler* m_hRevitWndHook;
        RevitRibbonHookHandler m_pRevitRibbonHook;
        /// <summary>
        /// Native identifiers held as IntPtr, where IntPtr.Zero means none is set.
        /// </summary>
        IntPtr m_pClosingDocID;
        /// <summary>
        /// Operation-state flags, read and written through the internal properties below. All start
        /// false except m_bOpenFirstTime and m_bApplicationInitialized, which the constructor sets
        /// true.
        /// </summary>
        bool m_bSyncOnEvent;
        bool m_bOpenFirstTime;
        bool m_bOpenLinkStarted;
        bool m_bIsRVTLinkCheckedOut;
        bool m_bOpenFromDiskOrRecentListStarted;
        bool m_bIsReloadLaunched;
        bool m_bIsReloadRunFromSync;
        bool m_bUpdSerCopyInProg;
        bool m_bApplicationInitialized;
        IntPtr m_pCurDocAppID;
        /// <summary>
        /// Plugin documents tied to the operation in progress; null when there is none.
        /// </summary>
        DocumentStorage.DsDocument m_pSavingDoc;
        DocumentStorage.DsDocument m_pOpeningDoc;
        DocumentStorage.DsDocument m_pDocumentWhereReferenceChanged;
        DocumentStorage.DsDocument m_pLocalCopyDocumentWhereReferenceChanged;
        DocumentStorage.DsDocument m_pDocumentWhereReferenceChanged2;
        AppWindow m_pAppWindow;
        bool m_bCommandInProgress;
        DocumentStorage.DsDocument m_pDDEDoc;
        bool m_bDoReload;
        bool m_bDoNotPerformOpenCloseEvents;
        string m_sResolveLinksDialogPresentDocument;
        /// <summary>
        /// Starts as an empty list, unlike m_listUpdatedLinks, which stays null until the
        /// UpdatedLinks setter assigns it.
        /// </summary>
        List<string> m_sUpdatedRefsPath;
        unsafe ElementBorrowingHookHandler* m_ElementBorrowingHook;
        DocumentStorage.DocStorage.WorksharedFileChangedEventHandler m_pWorksharedFileChangedDelegate;
        DocumentStorage.DocStorage.WorksharedFileLockedEventHandler m_pWorksharedFileLockedDelegate;
        DocumentStorage.DocStorage.OpenDocFromPWEventHandler m_pOpenDocFromPWDelegate;
        DocumentStorage.DocStorage.ReferencesChangedEventHandler m_pReferencesChangedDelegate;
        List<string> m_listUpdatedLinks;
        string m_sOrigSaveAsPath;
        unsafe RenderPaletteHookHandler* m_hRenderHookHandler;
        bool m_bNeedToReloadFamilies;
        bool m_bCheckReloadFamilies;
        unsafe ProjectBrowserHookInstaller* m_hProjectBrowserHookInstaller;
        /// <summary>
        /// Exposed read-only through MainThreadDispatcher, which has no setter.
        /// </summary>
        Dispatcher m_pMainThreadDispatcher;
        System.EventHandler m_pValidateRibbonStateDelegate;
        /// <summary>
        /// Outcome flags for the last synchronize, command and open. The constructor leaves them
        /// unset, so they start at the default false.
        /// </summary>
        bool m_bIsLastSynchOperationSuccessful;
        bool m_bIsCommandFailed;
        bool m_bIsLastOpenOperationSuccessful;
        /// <summary>
        /// The timer and its callback are held in fields so they stay referenced; a
        /// System.Threading.Timer with no live reference can be collected and stop firing.
        /// </summary>
        System.Threading.Timer m_pPostInitTimer;
        System.Threading.TimerCallback m_pPostInitTimerDelegate;
        /// <summary>
        /// Initialised to an empty string rather than null.
        /// </summary>
        string m_sDelayedOpenDocumentPath;
        #endregion

        #region Properties
        internal RevitEventsMngr GetEventsMngr()
        {
            return m_pRevitEventsMngr;

        }
        internal Autodesk.Revit.UI.UIControlledApplication GetCtrlApp()
        {
            return m_pCtrlApp;
        }
        /// <summary>
        /// Returns the same field as GetApplication; both return m_pApp.
        /// </summary>
        internal Autodesk.Revit.ApplicationServices.Application GetEventsInfo()
        {
            return m_pApp;
        }
        /// <summary>
        /// Returns the same field as GetUIApplication.
        /// </summary>
        internal Autodesk.Revit.UI.UIApplication GetEventsInfoEx()
        {
            return m_pUIApp;
        }

        internal System.Resources.ResourceSet GetResources()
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

        /// <summary>
        /// Holds IntPtr.Zero until set.
        /// </summary>
        internal IntPtr  ClosingDocID
        {
            get { return m_pClosingDocID; }
            set { m_pClosingDocID = value; }
        }
        internal bool SyncOnEvent
        {
            get { return m_bSyncOnEvent; }
            set { m_bSyncOnEvent = value; }
        }
        /// <summary>
        /// Starts true, unlike most other flags.
        /// </summary>
        internal bool OpenFirstTime
        {
            get { return m_bOpenFirstTime; }
            set { m_bOpenFirstTime = value; }
        }
        internal bool OpenLinkStarted
        {
            get { return m_bOpenLinkStarted; }
            set { m_bOpenLinkStarted = value; }
        }
        internal bool RVTLinkCheckedOut
        {
            get { return m_bIsRVTLinkCheckedOut; }
            set { m_bIsRVTLinkCheckedOut = value; }
        }  
        /// <summary>
        /// A Revit document object, unlike the DsDocument fields, which use the plugin's own
        /// document type.
        /// </summary>
        internal Autodesk.Revit.DB.Document SavedAsDoc
        {
            get { return m_pSavedAsDoc; }
            set {m_pSavedAsDoc = value;}
        }
        internal bool OpenFromDiskOrRecentListStarted
        {
            get { return m_bOpenFromDiskOrRecentListStarted; }
            set { m_bOpenFromDiskOrRecentListStarted = value; }
        }
        internal bool IsReloadLaunched
        {
            get { return m_bIsReloadLaunched; }
            set { m_bIsReloadLaunched = value; }
        }
        
        internal IntPtr CurDocAppID
        {
            get { return m_pCurDocAppID; }
            set { m_pCurDocAppID = value; }

        }
        internal RevitUI UI
        {
            get
            {
                return m_pUI;
            }
        }
        internal bool ReloadRunFromSync
        {
            get { return m_bIsReloadRunFromSync; }
            set { m_bIsReloadRunFromSync = value; }
        }   
        internal bool CommandInProgress
        {
            get { return m_bCommandInProgress; }
            set { m_bCommandInProgress = value; }
        }     
        internal string ResolveLinksDialogPresentDocument
        {
            get { return m_sResolveLinksDialogPresentDocument; }
            set { m_sResolveLinksDialogPresentDocument = value; }
        }
        internal bool DoNotPerformOpenCloseEvents
        {
            get { return m_bDoNotPerformOpenCloseEvents; }
            set { m_bDoNotPerformOpenCloseEvents = value; }
        }
        internal bool UpdateServerCopyInProgress
        {
            get { return m_bUpdSerCopyInProg; }
            set { m_bUpdSerCopyInProg = value; }
        }
        /// <summary>
        /// Read-only: m_pDDEDoc starts null and this class exposes no setter.
        /// </summary>
        internal DocumentStorage.DsDocument DDEDoc
        {
            get { return m_pDDEDoc; }
        }
        internal string OrigSaveAsPath
        {
            get { return m_sOrigSaveAsPath; }
            set { m_sOrigSaveAsPath = value; }
        }
        #endregion

        #region Methods

        internal DocumentStorage.DsDocument GetSavingDoc()
        {
            return m_pSavingDoc;
        }
        
        internal DocumentStorage.DsDocument GetOpeningDoc()
        {
            return m_pOpeningDoc;
        }
        internal Autodesk.Revit.ApplicationServices.Application GetApplication()
        {
            return m_pApp;
        }
        internal Autodesk.Revit.UI.UIApplication GetUIApplication()
        {
            return m_pUIApp;
        }
        internal DocumentStorage.DsDocument DocumentCreatedFromOpenEvent
        {
            get { return m_pDocCreatedFromOpenEvent; }
            set { m_pDocCreatedFromOpenEvent = value; }   
        }
        internal AppWindow GetAppWindow()
        {
            return m_pAppWindow;
        }
        /// <summary>
        /// Shows nothing for an empty list, and the list must not be null. The message is the
        /// localized header followed by one line per document holding only its file name. For paths
        /// ending in a.rvt and b.rvt the body reads " - a.rvt" and " - b.rvt", each followed by
        /// "\n\r". The box is owned by the singleton's app window and has only an OK button, so it
        /// blocks until dismissed.
        /// </summary>
        internal void ShowChangedReferences(List<string> referenceDocuments)
        {
            if (referenceDocuments.Count > 0)
            {
                string msg = DocumentStorage.LocalizedStrings.ReferenceDocumentsModified;
                msg += "\n\r";
                foreach (string docPath in referenceDocuments)
                {
                    msg += " - " + System.IO.Path.GetFileName(docPath);
                    msg += "\n\r";
                }
                System.Windows.Forms.MessageBox.Show((System.Windows.Forms.IWin32Window)RevitPlugin.Instance.m_pAppWindow, msg, DocumentStorage.LocalizedStrings.GeneralDlgTitle, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Returns the raw pointer. The constructor does not set m_ElementBorrowingHook, so it
        /// keeps the default null until assigned.
        /// </summary>
        internal unsafe ElementBorrowingHookHandler* ElementBorrowingHook()
        {
            return m_ElementBorrowingHook;
        }
        internal List<string> UpdatedLinks
        {
            get { return m_listUpdatedLinks; }
            set { m_listUpdatedLinks = value; }
        }
        internal bool NeedToReloadFamilies
        {
            get { return m_bNeedToReloadFamilies; }
            set { m_bNeedToReloadFamilies = value; }
        }
        internal bool CheckReloadFamilies
        {
            get { return m_bCheckReloadFamilies; }
            set { m_bCheckReloadFamilies = value; }
        }
        internal DocumentStorage.DsDocument DocumentWhereReferenceChanged
        {
            get { return m_pDocumentWhereReferenceChanged; }
            set { m_pDocumentWhereReferenceChanged = value; }
        }
        internal DocumentStorage.DsDocument DocumentWhereReferenceChanged2
        {
            get { return m_pDocumentWhereReferenceChanged2; }
            set { m_pDocumentWhereReferenceChanged2 = value; }
        }
        internal Dispatcher MainThreadDispatcher
        {
            get { return m_pMainThreadDispatcher; }
        }
        internal bool IsLastSynchOperationSuccessful
        {
            get { return m_bIsLastSynchOperationSuccessful; }
            set { m_bIsLastSynchOperationSuccessful = value; }
        }
        internal bool IsCommandFailed
        {
            get { return m_bIsCommandFailed; }
            set { m_bIsCommandFailed = value; }
        }
        /// <summary>
        /// The constructor sets this true.
        /// </summary>
        internal bool ApplicationInitialized
        {
            get { return m_bApplicationInitialized; }
            set { m_bApplicationInitialized = value; }
        }
        /// <summary>
        /// Empty string, not null, when no path is stored.
        /// </summary>
        internal string DelayedOpenDocumentPath
        {
            get { return m_sDelayedOpenDocumentPath; }
            set { m_sDelayedOpenDocumentPath = value; }
        }
        internal bool IsLastOpenOperationSuccessful
        {
            get { return m_bIsLastOpenOperationSuccessful; }
            set { m_bIsLastOpenOperationSuccessful = value; }
        }

        /// <summary>
        /// Private, so instances come only from Instance. Marked unsafe because it writes null into
        /// the pointer fields.
        /// </summary>
        private unsafe RevitPlugin()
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
            m_pPostInitTimerDelegate = new System.Threading.TimerCallback(this.PostInitProc);
            // Created disarmed: an Infinite due time and period mean the callback does not run
            // until Change arms the timer.
            m_pPostInitTimer = new System.Threading.Timer(m_pPostInitTimerDelegate, null, System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite);
            m_bApplicationInitialized = true;
            m_sDelayedOpenDocumentPath = "";
        }

        /// <summary>
        /// Runs on a thread-pool thread when the timer fires. It first disarms the timer again, so
        /// each arming produces one call of Utils.UpdateSharedParametersFile(true) even if a period
        /// was given.
        /// </summary>
        private void PostInitProc(Object pStateInfo)
        {
            m_pPostInitTimer.Change(System.Threading.Timeout.Infinite, System.Threading.Timeout.Infinite);
            Utils.UpdateSharedParametersFile(true);
        }
 
        #endregion
    }
}
