/*
 * RevitPlugin is a lazily created singleton that holds the integration's shared state: the Revit
 * application objects, native hook pointers, document references and many flags. Event-handling
 * code reads and sets these flags to coordinate open, save, reload, link and sync work. The
 * constructor resets that state and creates a stopped timer whose callback refreshes the shared
 * parameters file. A nested external event handler lets ProcessReferenceChanged run inside Revit
 * API context. StopRevitWorker uses WMI to kill worker child processes when the Revit process was
 * started by a "pwc" parent. LocalizationResolver hooks assembly resolution so culture-specific
 * resource assemblies load from a subfolder beside the main module.
 */
using System;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Threading;
using System.Windows.Forms;
using System.Resources;
using System.Management;
using System.Diagnostics;
using System.Reflection;
using System.Threading;

using System.Security.Permissions;

using PWRevitIntegr.Core;


using System.IO;
using System.Collections.Generic;

using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.DB.Structure;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using Autodesk.Revit.ApplicationServices;
using ASDK = Autodesk.Revit.DB.ExternalService;



using Exception = System.Exception;
using DateTime = System.DateTime;
using TimeSpan = System.TimeSpan;
using ApplicationException = System.ApplicationException;
using Element = Autodesk.Revit.DB.Element;
using View = Autodesk.Revit.DB.View;
using View3D = Autodesk.Revit.DB.View3D;
using Timer = System.Threading.Timer;
using PW_RevitType = System.Int32;

namespace PWRevitIntegr
{
    public partial class RevitPlugin
    {
        
        /// <summary>
        /// Revit calls Execute on its own thread when an ExternalEvent built on this handler is
        /// raised. This gives ProcessReferenceChanged a valid API context even when the trigger
        /// came from outside Revit; the null argument is passed through unchanged.
        /// </summary>
        private class RevitAPIContextSwitcher : IExternalEventHandler
        {
            #region IExternalEventHandler Membres

            public void Execute(UIApplication pUIApp)
            {
                RevitPlugin.Instance.ProcessReferenceChanged(null);
            }

            /// <summary>
            /// Fixed identifier that Revit uses to name this external event handler.
            /// </summary>
            public string GetName()
            {
                return "PW_RevitAPIContextSwitcher";
            }

            #endregion
        };

        /// <summary>
        /// Private so that only the Instance getter can construct the object. It is marked unsafe
        /// because it assigns the native pointer fields. Nearly every flag starts false and every
        /// reference null; m_bOpenFirstTime is the one flag that starts true.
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

            m_bDoReload = false;

            m_pDocumentWhereReferenceChanged = null;
            m_pLocalCopyDocumentWhereReferenceChanged = null;
            m_pDocumentWhereReferenceChanged2 = null;
            
            m_sOrigSaveAsPath = null;

            m_bNeedToReloadFamilies = false;
            m_bCheckReloadFamilies = false;
            m_bDoNotPerformOpenCloseEvents = false;
            m_bARI_SkipEventsProcessing = false;
        	m_sResolveLinksDialogPresentDocument = null;
            // Capacity 0 gives an empty list that is never null.
            m_sUpdatedRefsPath = new List<string>(0);
            
            // The callback delegate is kept in a field alongside the timer that uses it.
            m_pPostInitTimerDelegate = new TimerCallback(PostInitProc);
            // Due time and period are both Infinite, so the timer stays idle until Change is
            // called on it (it is exposed through PostInitTimer).
            m_pPostInitTimer = new Timer(m_pPostInitTimerDelegate, null, Timeout.Infinite, Timeout.Infinite);
            
            m_pLocalizationResolver = null;

            m_bApplicationInitialized = false;

            m_pRevitAPIContextSwitcher = null;

            m_bDoNotPerformShowDlgEvent = false;
            // Starts as an empty string rather than null.
            m_sDelayedOpenDocumentPath = "";
            m_bForceSavingTransmittedModel = false;
        }

        #region Properties
        
        /// <summary>
        /// Constructs the singleton on first read. If the constructor throws, the message is traced
        /// and null is returned; m_pInstance stays null, so the next read tries again.
        /// </summary>
        internal static RevitPlugin Instance
        {
            get
            {
                Exception pEx = null;

                if (null == m_pInstance)
                {
                    try
                    {
                        m_pInstance = new RevitPlugin();
                    }
                    catch (Exception ex)
                    {
                        pEx = ex;
                        Trace.WriteLine("PW Revit plugin instance can't be created:" + pEx.Message);
                        return null;
                    }
                }

                return m_pInstance;
            }
        }
        
        /// <summary>
        /// Runs on a thread-pool thread when the timer fires. It first disarms the timer, so even a
        /// periodic arming produces one call, then rewrites the shared parameters file with the
        /// argument true.
        /// </summary>
        private void PostInitProc(object pStateInfo)
        {
            m_pPostInitTimer.Change(Timeout.Infinite, Timeout.Infinite);
            PWRevitIntegr.Utils.UpdateSharedParametersFile(true);
        }
        
        /// <summary>
        /// Works in two WMI passes. The first finds the parent of the current process and returns
        /// early unless that parent is named "pwc". The second lists the current process's children
        /// and kills each one whose executable path ends with Constants.RevitWorkerProcessName.
        /// Every failure is traced and swallowed.
        /// </summary>
        private void StopRevitWorker()
        {
            Process pCurrProc = null, pParentProc = null;
            ManagementObject mo = null;
            ManagementObjectSearcher searcher = null;
            ManagementObjectCollection moc = null;

            try
            {
                pCurrProc = Process.GetCurrentProcess();
                // revit
                string query = "select ParentProcessId from Win32_Process where ProcessId=" + pCurrProc.Id;
                searcher = new ManagementObjectSearcher(query);
                moc = searcher.Get();                
                
                // No row means WMI did not report the current process, so there is nothing to
                // check.
                if (0 == moc.Count)
                {
                    return;
                }
                
                using (ManagementObjectCollection.ManagementObjectEnumerator enumParentProcID = moc.GetEnumerator())
                {
                    // Only the first row is used, since a process id matches at most one process.
                    if (enumParentProcID.MoveNext())
                    {
                        mo = (ManagementObject)enumParentProcID.Current;
                        // WMI returns ParentProcessId as an unsigned value, so it goes through
                        // ToString and int.Parse. GetProcessById throws if the parent has already
                        // exited, and the catch below handles that.
                        pParentProc = Process.GetProcessById(int.Parse(mo["ParentProcessId"].ToString()));

                        // ProcessName has no extension and is lowercased, so "PWC" and "pwc" both
                        // pass.
                        if (!pParentProc.ProcessName.ToLower().Equals("pwc"))
                        {
                            return;
                        }
                    }
                }
                query = "select ExecutablePath, ProcessId from Win32_Process where ParentProcessId=" + pCurrProc.Id;
                // The same searcher is reused by swapping its query text; the second query selects
                // children of the current process instead of its own row.
                searcher.Query.QueryString = query;
                moc = searcher.Get();

                if (0 == moc.Count)
                {
                    return;
                }

                Process worker = null;
                
                foreach (ManagementObject mo1 in moc)
                {
                    // The path is lowercased before EndsWith, so only a lowercase
                    // Constants.RevitWorkerProcessName can match. Every matching child is killed,
                    // not just the first.
                    if (mo1["ExecutablePath"].ToString().ToLower().EndsWith(Constants.RevitWorkerProcessName))
                    {
                        worker = Process.GetProcessById(int.Parse(mo1["ProcessId"].ToString()));
                        if (worker != null)
                        {
                            worker.Kill();
                            // WaitForExit blocks until the worker has terminated, so it is gone by
                            // the time the loop moves on.
                            worker.WaitForExit();
                            Trace.WriteLine("RevitWorker process stopped");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Trace.WriteLine("Cannot stop RevitWorker process: " + ex.Message);
            }
        }
        

        /// <summary>
        /// Null until assigned, because the constructor clears it.
        /// </summary>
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

        /// <summary>
        /// Returns the raw native pointer, which can be null, so callers must be in an unsafe
        /// context and check it. The same holds for the other pointer getters below.
        /// </summary>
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
        /// IntPtr.Zero means no document is being closed; that is the constructor's initial value.
        /// </summary>
        internal System.IntPtr ClosingDocID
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
            get
            {
                return m_bSyncOnEvent;
            }

            set
            {
                m_bSyncOnEvent = value;
            }
        }

        /// <summary>
        /// The only flag the constructor sets to true.
        /// </summary>
        internal bool OpenFirstTime
        {
            get
            {
                return m_bOpenFirstTime;
            }

            set
            {
                m_bOpenFirstTime = value;
            }
        }

        internal bool OpenLinkStarted
        {
            get
            {
                return m_bOpenLinkStarted;
            }
            set
            {
                m_bOpenLinkStarted = value;
            }
        }
        internal bool RVTLinkCheckedOut
        {
            get
            {
                return m_bIsRVTLinkCheckedOut;
            }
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
            get
            {
                return m_bOpenFromDiskOrRecentListStarted;
            }
            set
            {
                m_bOpenFromDiskOrRecentListStarted = value;
            }
        }

        internal bool IsReloadLaunched
        {
            get
            {
                return m_bIsReloadLaunched;
            }
            set
            {
                m_bIsReloadLaunched = value;
            }
        }

        /// <summary>
        /// IntPtr.Zero until a native document handle is stored.
        /// </summary>
        internal System.IntPtr CurDocAppID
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
        /// Read-only here; m_pUI is not assigned in the constructor, so it is null until set
        /// elsewhere in this class.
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
            get
            {
                return m_bIsReloadRunFromSync;
            }
            set
            {
                m_bIsReloadRunFromSync = value;
            }
        }

        internal bool CommandInProgress
        {
            get
            {
                return m_bCommandInProgress;
            }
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
        
        /// <summary>
        /// The setter writes the value to
        /// ProjectPlugin.Utils.IntegrationServices.SilentDocumentOpen before the local field,
        /// keeping the two in step. The getter returns only the local field.
        /// </summary>
        internal bool DoNotPerformOpenCloseEvents
        {
            get
            {
                return m_bDoNotPerformOpenCloseEvents;
            }
            set
            {
                ProjectPlugin.Utils.IntegrationServices.SilentDocumentOpen = value;
                m_bDoNotPerformOpenCloseEvents = value;
            }
        }

        internal bool ARI_SkipEventsProcessing
        {
            get
            {
                return m_bARI_SkipEventsProcessing;
            }

            set
            {
                m_bARI_SkipEventsProcessing = value;
            }
        }

        internal bool UpdateServerCopyInProgress
        {
            get
            {
                return m_bUpdSerCopyInProg;
            }
            set
            {
                m_bUpdSerCopyInProg = value;
            }
        }

        /// <summary>
        /// Read-only; the constructor sets it to null.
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

        #region Other Methods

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
        /// Builds a warning listing only the file names of the given paths, each on its own line
        /// with a " - " prefix, under the localized header. An empty list shows nothing, and the
        /// list must not be null. For example, paths C:\a\x.rvt and D:\b\y.rvt produce the header
        /// followed by " - x.rvt" and " - y.rvt". The cast requires AppWindow to implement
        /// IWin32Window so the box is owned by the Revit window.
        /// </summary>
        internal void ShowChangedReferences(List<string> referenceDocuments)
        {
            if (referenceDocuments.Count > 0)
            {
                string sMessage = DS.LocalizedStrings.ReferenceDocumentsModified;
                sMessage += "\n\r";

                foreach (string path in referenceDocuments)
                {
                    sMessage += " - " + Path.GetFileName(path);
                    sMessage += "\n\r";
                }

                System.Windows.Forms.MessageBox.Show((System.Windows.Forms.IWin32Window)RevitPlugin.Instance.m_pAppWindow, sMessage, DS.LocalizedStrings.GeneralDlgTitle,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        internal unsafe ElementBorrowingHookHandler* ElementBorrowingHook()
        {
            return m_ElementBorrowingHook;
        }
        
        /// <summary>
        /// The backing field is not assigned in the constructor, so this is null until a list is
        /// set.
        /// </summary>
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
            get
            {
                return m_bNeedToReloadFamilies;
            }
            set
            {
                m_bNeedToReloadFamilies = value;
            }
        }

        internal bool CheckReloadFamilies
        {
            get
            {
                return m_bCheckReloadFamilies;
            }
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

        /// <summary>
        /// m_pMainThreadDispatcher is not assigned in this file, so this returns null until other
        /// code of this class sets it.
        /// </summary>
        internal Dispatcher MainThreadDispatcher
        {
            get
            {
                return m_pMainThreadDispatcher;
            }
        }

        /// <summary>
        /// Not assigned in the constructor, so it defaults to false.
        /// </summary>
        internal bool IsLastSynchOperationSuccessful
        {
            get
            {
                return m_bIsLastSynchOperationSuccessful;
            }
            set
            {
                m_bIsLastSynchOperationSuccessful = value;
            }
        }
        internal bool IsCommandFailed
        {
            get
            {
                return m_bIsCommandFailed;
            }
            set
            {
                m_bIsCommandFailed = value;
            }
        }

        internal bool ApplicationInitialized
        {
            get
            {
                return m_bApplicationInitialized;
            }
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
            get
            {
                return m_bIsLastOpenOperationSuccessful;
            }
            set
            {
                m_bIsLastOpenOperationSuccessful = value;
            }
        }

        internal bool ForceSavingTransmittedModel
        {
            get
            {
                return m_bForceSavingTransmittedModel;
            }
            set
            {
                m_bForceSavingTransmittedModel = value;
            }
        }
        /// <summary>
        /// Read-only. The backing list is not created in the constructor, so this is null until
        /// other code of this class assigns it.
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
        /// Exposes the post-init timer; calling Change on it with a finite due time schedules a
        /// single PostInitProc run.
        /// </summary>
        internal Timer PostInitTimer
        {
            get
            {
                return m_pPostInitTimer;
            }
        }

        /// <summary>
        /// Auto-property that defaults to false.
        /// </summary>
        internal Boolean IsDetachFromCentral { get; set; }

        internal bool DoNotPerformShowDlgEvent
        {
            get
            {
                return m_bDoNotPerformShowDlgEvent;
            }
            set
            {
                m_bDoNotPerformShowDlgEvent = value;
            }
        }

        /// <summary>
        /// Not assigned in the constructor, so it defaults to false.
        /// </summary>
        internal bool HandleExportEvent
        {
            get
            {
                return m_bHandleExportEvent;
            }
            set
            {
                m_bHandleExportEvent = value;
            }
        }

        #endregion
        
        #region Data Members

        /// <summary>
        /// Backing field for the lazily built singleton; it stays null while construction keeps
        /// failing.
        /// </summary>
        private static RevitPlugin m_pInstance = null;

        // reload and saving file in some server location events mngr
        private RevitEventsMngr m_pRevitEventsMngr;

        private RevitUI m_pUI;

        private UIControlledApplication m_pCtrlApp;

        // used for getting events info
        private Autodesk.Revit.ApplicationServices.Application m_pApp;
        private UIApplication m_pUIApp;

        // save as operation
        private Autodesk.Revit.DB.Document m_pSavedAsDoc;

        // status bar hook
        private unsafe StatusBarWorksetsHook* m_hStatusBarWorksetsHook;
        /// <summary>
        /// Cleared by the constructor and set through DocumentCreatedFromOpenEvent.
        /// </summary>
        private DS.DsDocument m_pDocCreatedFromOpenEvent;

        private unsafe StatusBarEditRequestHook* m_hStatusBarEditRequestHook;

        // localized strings resource
        private ResourceSet m_pResSet;
        
        private unsafe FileOpenHookHandler* m_hFileOpenHook;
        
        private unsafe SaveOptionsHookHandler* m_hSaveOptionsHook;
        
        private unsafe RevitWndHookHandler* m_hRevitWndHook;

		private RevitRibbonHookHandler m_pRevitRibbonHook;
		
        private unsafe RenderPaletteHookHandler* m_hRenderHookHandler;

		private unsafe ProjectBrowserHookInstaller* m_hProjectBrowserHookInstaller;

        /// <summary>
        /// Holds IntPtr.Zero when no document is closing.
        /// </summary>
        private IntPtr m_pClosingDocID;

        private Boolean m_bSyncOnEvent;
        private Boolean m_bOpenFirstTime;
        private Boolean m_bOpenLinkStarted;
        private Boolean m_bIsRVTLinkCheckedOut;

        private Boolean m_bOpenFromDiskOrRecentListStarted;
        private Boolean m_bIsReloadLaunched;
        private Boolean m_bIsReloadRunFromSync;
        private Boolean m_bUpdSerCopyInProg;
        private Boolean m_bApplicationInitialized;

        // document with native handle gotten from Revit API
        private IntPtr m_pCurDocAppID;

        private DS.DsDocument m_pSavingDoc;

        private DS.DsDocument m_pOpeningDoc;
        
        private DS.DsDocument m_pDocumentWhereReferenceChanged;
        /// <summary>
        /// Cleared in the constructor; no accessor in this file reads it.
        /// </summary>
        private DS.DsDocument m_pLocalCopyDocumentWhereReferenceChanged;
        private DS.DsDocument m_pDocumentWhereReferenceChanged2;

        private AppWindow m_pAppWindow;
        
        private Boolean m_bCommandInProgress;

        private string m_sOrigSaveAsPath;

        DS.DsDocument m_pDDEDoc;

        bool m_bDoReload;
        private Boolean m_bDoNotPerformOpenCloseEvents;

        private bool m_bARI_SkipEventsProcessing;
        
        private string m_sResolveLinksDialogPresentDocument;
        /// <summary>
        /// Created empty in the constructor rather than left null.
        /// </summary>
        private List<string> m_sUpdatedRefsPath;

        private unsafe ElementBorrowingHookHandler* m_ElementBorrowingHook;

        /// <summary>
        /// These four DS.DocStorage delegate fields start as null through their initializers.
        /// </summary>
        private DS.DocStorage.WorksharedFileChangedEventHandler m_pWorksharedFileChangedDelegate = null;
        private DS.DocStorage.WorksharedFileLockedEventHandler m_pWorksharedFileLockedDelegate = null;
        private DS.DocStorage.OpenDocFromPWEventHandler m_pOpenDocFromPWDelegate = null;
        private DS.DocStorage.ReferencesChangedEventHandler m_pReferencesChangedDelegate = null;

        List<string> m_listUpdatedLinks;
        private bool m_bNeedToReloadFamilies;
        private bool m_bCheckReloadFamilies;

        private Dispatcher m_pMainThreadDispatcher;

        private EventHandler m_pValidateRibbonStateDelegate;

        // reload status
        private Boolean m_bIsLastSynchOperationSuccessful;
        private Boolean m_bIsCommandFailed;

        private Boolean m_bIsLastOpenOperationSuccessful;

        // flag is set after inserting transmitted model - forces saving it into server
        private Boolean m_bForceSavingTransmittedModel;
                
        /// <summary>
        /// Created idle in the constructor; only Change arms it, and PostInitProc disarms it again.
        /// </summary>
        private System.Threading.Timer m_pPostInitTimer;
        private TimerCallback m_pPostInitTimerDelegate;

        private string m_sDelayedOpenDocumentPath;
        private List<Link> m_pUpdatedIFCLinks;
        private string m_sIFCLinksMasterPath;

        bool m_bDoNotPerformShowDlgEvent;
        /// <summary>
        /// ExternalEvent that triggers RevitAPIContextSwitcher; null after construction until it is
        /// created.
        /// </summary>
        private ExternalEvent m_pRevitAPIContextSwitcher;

        bool m_bHandleExportEvent;

        #endregion
        #region Supporting classes
        /// <summary>
        /// Registers an AssemblyResolve handler for non-English cultures so that satellite resource
        /// assemblies are found. They are loaded from &lt;main module
        /// folder&gt;\&lt;culture&gt;\&lt;name&gt;.resources.dll. Dispose removes the handler
        /// again.
        /// </summary>
        private class LocalizationResolver : IDisposable
        {
            public LocalizationResolver()
            {
                // The culture code is lowercased so that it compares with "en" and builds the
                // folder name consistently.
                string sCurrentCulture = DS.DocStorage.Instance.PWCultureCode.ToLower();
                m_sCulture = sCurrentCulture;

                // For "en" no handler is registered, so resource lookup is left to the runtime's
                // default probing.
                if (!sCurrentCulture.Equals("en"))
                {
                    // The assembly that defines DocStorage's runtime type gives one prefix, and
                    // this executing assembly gives the other. Both are lowercased and suffixed
                    // with ".resources".
                    m_sDocStorageResourcesName = ((object)DS.DocStorage.Instance).GetType().Assembly.GetName().Name.ToLower() + m_sResoucesName;
                    m_sMainModuleResourcesName = Assembly.GetExecutingAssembly().GetName().Name.ToLower() + m_sResoucesName;
                    m_sMainModuleLocation = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);

                    ResolveEventHandler roleHandler = new ResolveEventHandler(ResolveLocation);
                    m_pResolveHandler = roleHandler;
                    // The handler is stored first so that RemoveLocationResolver can detach the
                    // same delegate.
                    AppDomain.CurrentDomain.AssemblyResolve += roleHandler;
                }
            }

            /// <summary>
            /// Clearing the field makes a second call do nothing.
            /// </summary>
            private void RemoveLocationResolver()
            {
                if (null != m_pResolveHandler)
                {
                    AppDomain.CurrentDomain.AssemblyResolve -= m_pResolveHandler;
                    m_pResolveHandler = null;
                }
            }

            /// <summary>
            /// args.Name is a full display name, so it is lowercased and matched by prefix. For
            /// example, with culture "de" and an assembly named PWRevitIntegr,
            /// "pwrevitintegr.resources, Culture=de, ..." matches and the file sought is &lt;main
            /// module folder&gt;\de\pwrevitintegr.resources.dll.
            /// </summary>
            private Assembly ResolveLocation(Object sender, ResolveEventArgs args)
            {
                String idx = args.Name.ToLower();

                if (idx.StartsWith(m_sMainModuleResourcesName) || idx.StartsWith(m_sDocStorageResourcesName))
                {
                    string sResName = string.Empty;
                    // The main module prefix is tested first, so it wins if a name matches both
                    // prefixes.
                    if (idx.StartsWith(m_sMainModuleResourcesName))
                    {
                        sResName = m_sMainModuleResourcesName;
                    }
                    else
                    {
                        sResName = m_sDocStorageResourcesName;
                    }
                    // Both kinds of resource assembly are looked for in the main module's folder,
                    // not in DocStorage's own location.
                    string assemblyLocation = Path.Combine(m_sMainModuleLocation, m_sCulture, sResName + ".dll");
                    if (File.Exists(assemblyLocation))
                        return Assembly.LoadFrom(assemblyLocation);
                }

                // Returning null lets other resolvers or the default failure handle names that do
                // not match or files that do not exist.
                return null;
            }

            /// <summary>
            /// The handler is removed only when disposing is true.
            /// </summary>
            protected virtual void Dispose(bool disposing)
            {
                if (disposing)
                {
                    RemoveLocationResolver();
                }
            }

            public void Dispose()
            {
                Dispose(true);
                GC.SuppressFinalize(this);
            }

            private ResolveEventHandler m_pResolveHandler;

            private const string m_sResoucesName = ".resources";
            private string m_sDocStorageResourcesName;
            private string m_sMainModuleResourcesName;
            private string m_sCulture;
            private string m_sMainModuleLocation;
        };
        /// <summary>
        /// Null after construction until a resolver is created.
        /// </summary>
        private LocalizationResolver m_pLocalizationResolver;
#endregion
    }
}
