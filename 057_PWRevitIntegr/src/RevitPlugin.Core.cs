// The add-in's core, whose bodies stood in the native part and are in no copy: the start and end of the plug-in
// (which also start ProjectPlugin through IntegrationServices), reference processing, the handlers of the host's
// events, the command binding's handler and the standard handling of a taken-over command. Written from their
// callers, their names and the members beside them. The start binds the host commands of the registry to the
// command binding's handler, and the end unbinds them; a bound command whose host command is posted is bound again
// at the host's next idle moment; a menu command the main window's hook runs is handed on to the window. The start
// tells DS the host's version; a model of the data source opened takes its references (DsDocument's
// InitializeReferences, ValidateReferences and reference polling), its unresolved links going to the resolve-links
// dialog.
#region Namespaces

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using System.Windows.Threading;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.UI;
using Autodesk.Revit.UI.Events;
using ProjectPlugin.Utils;

#endregion

[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("PWRevitIntegr.Tests")]

namespace PWRevitIntegr
{
    #region Class RevitPlugin

    public partial class RevitPlugin
    {
        /// <summary>Whether ProjectPlugin's start completed (then it is shut down with the add-in).</summary>
        private bool m_bAdvancedIntegrationStarted;

        /// <summary>The host commands of the registry, bound to the add-in's handler.</summary>
        private CommandsBinding m_pCommandsBinding;

        /// <summary>The bound commands posted unbound, bound again when the host is idle.</summary>
        private readonly List<string> m_listCommandsToRebind = new List<string>(0);

        /// <summary>Set when a local copy of a central file is to be made from the recent-files list.</summary>
        internal bool CreateLocalCopyFromRecentList { get; set; }

        internal unsafe bool Initialize(UIControlledApplication pApplication)
        {
            m_pCtrlApp = pApplication;
            m_pUIApp = (UIApplication)pApplication.GetType().GetField("m_uiapplication", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(pApplication);
            m_pApp = m_pUIApp.Application;
            m_pMainThreadDispatcher = Dispatcher.CurrentDispatcher;
            m_pAppWindow = new AppWindow(pApplication.MainWindowHandle);
            m_pLocalizationResolver = new LocalizationResolver();

            DS.DocStorage.Instance.AppWindow = m_pAppWindow;
            SetHostVersion();
            // the notification window is owned by the host's main window, when it has one
            NotificationWindow.Initialize(IntPtr.Zero != m_pAppWindow.Handle ? m_pAppWindow : null);
            if (!DS.DocStorage.Instance.Initialize())
                return false;

            m_pWorksharedFileChangedDelegate = new DS.DocStorage.WorksharedFileChangedEventHandler(WorksharedFileChangedHandler);
            m_pReferencesChangedDelegate = new DS.DocStorage.ReferencesChangedEventHandler(ReferencesChangedHandler);
            DS.DocStorage.Instance.WorksharedFileChanged += m_pWorksharedFileChangedDelegate;
            DS.DocStorage.Instance.ReferencesChanged += m_pReferencesChangedDelegate;

            CommandsRegistry.Initialize();
            m_pCommandsBinding = new CommandsBinding();
            foreach (string sCmd in CommandsRegistry.RibbonCommandIds)
                m_pCommandsBinding.BindCommand(sCmd);

            m_pUI = new RevitUI();
            m_pUI.InitializeItems(pApplication);

            m_pRevitEventsMngr = new RevitEventsMngr();
            m_pRevitEventsMngr.AddEventHandlers();

            m_pRevitRibbonHook = new RevitRibbonHookHandler();
            m_pRevitRibbonHook.SetHook();

            m_hFileOpenHook = NativeHooks.NewFileOpenHook();
            m_hSaveOptionsHook = NativeHooks.NewSaveOptionsHook();
            m_hRevitWndHook = NativeHooks.NewRevitWndHook(m_pAppWindow.Handle);
            m_hStatusBarWorksetsHook = NativeHooks.NewStatusBarWorksetsHook(m_pAppWindow.Handle);
            m_hStatusBarEditRequestHook = NativeHooks.NewStatusBarEditRequestHook(m_pAppWindow.Handle);

            m_pRevitAPIContextSwitcher = ExternalEvent.Create(new RevitAPIContextSwitcher());
            m_pPostInitTimer.Change(Constants.POSTINIT_DELAY, Timeout.Infinite);

            // The advanced integration (ProjectPlugin) runs inside this add-in: it gets the basic services, then
            // starts; the basic integration goes on without it if it cannot
            IntegrationServices.Basic = new BasicIntegrationServices();
            try
            {
                m_bAdvancedIntegrationStarted = Result.Succeeded == IntegrationServices.OnStartup(pApplication);
            }
            catch (Exception ex)
            {
                DS.Logger.WriteError("Advanced integration cannot start: " + ex.Message);
                Trace.WriteLine("Advanced integration cannot start: " + ex);
            }
            return true;
        }

        /// <summary>DS writes the permission files of the host's version (their names changed with 2024).</summary>
        internal void SetHostVersion()
        {
            int iVersion;
            DS.DocStorage.Instance.SetIsRevit2024orHigher(int.TryParse(m_pApp.VersionNumber, out iVersion) && iVersion >= 2024);
        }

        internal unsafe void Shutdown(UIControlledApplication pApplication)
        {
            m_pPostInitTimer.Change(Timeout.Infinite, Timeout.Infinite);
            if (null != m_pRevitRibbonHook)
                m_pRevitRibbonHook.DetachHandler();
            if (null != m_pRevitEventsMngr)
            {
                m_pRevitEventsMngr.RemoveEventHandlers();
                m_pRevitEventsMngr.Dispose();
                m_pRevitEventsMngr = null;
            }
            if (null != m_pUI)
                m_pUI.Destroy();
            if (null != m_pCommandsBinding)
            {
                foreach (string sCmd in CommandsRegistry.RibbonCommandIds)
                    m_pCommandsBinding.UnbindCommand(sCmd);
            }
            if (m_bAdvancedIntegrationStarted)
                IntegrationServices.OnShutdown(pApplication);
            DS.DocStorage.Instance.WorksharedFileChanged -= m_pWorksharedFileChangedDelegate;
            DS.DocStorage.Instance.ReferencesChanged -= m_pReferencesChangedDelegate;
            DS.DocStorage.Instance.CloseAll();
            DS.DocStorage.Instance.Uninitialize();
            NativeHooks.Free(m_hFileOpenHook);
            m_hFileOpenHook = null;
            NativeHooks.Free(m_hSaveOptionsHook);
            m_hSaveOptionsHook = null;
            NativeHooks.Free(m_hRevitWndHook);
            m_hRevitWndHook = null;
            NativeHooks.Free(m_hStatusBarWorksetsHook);
            m_hStatusBarWorksetsHook = null;
            NativeHooks.Free(m_hStatusBarEditRequestHook);
            m_hStatusBarEditRequestHook = null;
            if (null != m_pRevitAPIContextSwitcher)
                m_pRevitAPIContextSwitcher.Dispose();
            if (null != m_pLocalizationResolver)
                m_pLocalizationResolver.Dispose();
            StopRevitWorker();
        }

        /// <summary>Posts the host's own command of a command the add-in took over. A bound command's binding is
        /// removed first (posted while bound, it would come back to the add-in) and put back at the host's next idle
        /// moment, once the host ran the command.</summary>
        internal void PostHostCommand(RevitCommandId cmdId)
        {
            if (cmdId.HasBinding)
            {
                m_pCommandsBinding.UnbindCommand(cmdId.Name);
                if (0 == m_listCommandsToRebind.Count)
                    m_pUIApp.Idling += new EventHandler<IdlingEventArgs>(RebindCommandsHandler);
                m_listCommandsToRebind.Add(cmdId.Name);
            }
            m_pUIApp.PostCommand(cmdId);
        }

        /// <summary>The host is idle after running the commands posted unbound: they are bound again.</summary>
        private void RebindCommandsHandler(object sender, IdlingEventArgs e)
        {
            m_pUIApp.Idling -= new EventHandler<IdlingEventArgs>(RebindCommandsHandler);
            foreach (string sCmd in m_listCommandsToRebind)
                m_pCommandsBinding.BindCommand(sCmd);
            m_listCommandsToRebind.Clear();
        }

        /// <summary>A workshared file changed in the data source: its references are brought up to date later.</summary>
        private void WorksharedFileChangedHandler(object sender, DS.DocStorage.WorksharedFileChangedEventArgs e)
        {
            DocumentWhereReferenceChanged = e.ChangedDoc;
        }

        private void ReferencesChangedHandler(object sender, DS.DocStorage.ReferencesChangedEventArgs e)
        {
            OnReferenceChanged(e.ChangedDoc, e.CalledByServer, e.UpdatedRefsPath, e.LocalCopyDoc);
        }

        /// <summary>The references of a document changed in the data source (or the user asked to reload them):
        /// the local copies are brought up to date now when the host's API may be called, else at its next idle
        /// moment (through the external event).</summary>
        internal void OnReferenceChanged(DS.DsDocument pDoc, bool bFromEvent, List<string> sUpdatedRefsPath, DS.DsDocument pLocalCopy)
        {
            m_pDocumentWhereReferenceChanged = pDoc;
            m_pLocalCopyDocumentWhereReferenceChanged = pLocalCopy;
            m_sUpdatedRefsPath = sUpdatedRefsPath ?? new List<string>(0);
            if (bFromEvent && null != m_pRevitAPIContextSwitcher)
                m_pRevitAPIContextSwitcher.Raise();
            else
                ProcessReferenceChanged(null);
        }

        /// <summary>Brings the references of the document where they changed up to date from the data source, tells
        /// the user which changed there, and reloads those links in the host (all its links when none is named).</summary>
        internal void ProcessReferenceChanged(object pState)
        {
            DS.DsDocument pDoc = m_pDocumentWhereReferenceChanged;
            if (null == pDoc)
                return;
            m_pDocumentWhereReferenceChanged = null;

            List<string> changed = pDoc.AskReloadReferences(true);
            foreach (string path in m_sUpdatedRefsPath)
                if (!changed.Contains(path))
                    changed.Add(path);

            Document pRevitDoc = Utils.GetDocumentByDsDocument(m_pLocalCopyDocumentWhereReferenceChanged ?? pDoc) ?? Utils.GetCurrentDocument();
            m_listUpdatedLinks = new List<string>(0);
            if (null != pRevitDoc)
            {
                foreach (RevitLinkType link in new FilteredElementCollector(pRevitDoc).OfClass(typeof(RevitLinkType)))
                {
                    ExternalFileReference efr = link.ExternalFile;
                    string path = null == efr ? null : ModelPathUtils.ConvertModelPathToUserVisiblePath(efr.GetAbsolutePath());
                    if (!string.IsNullOrEmpty(path) && (0 == changed.Count || ContainsFileName(changed, path)))
                    {
                        link.Reload();
                        m_listUpdatedLinks.Add(path);
                    }
                }
            }
            m_pLocalCopyDocumentWhereReferenceChanged = null;
            m_sUpdatedRefsPath = new List<string>(0);
            ShowChangedReferences(changed);
        }

        /// <summary>A model of the data source opened: it takes the references the data source holds for it (their
        /// copies fetched); its links whose file is no document of the data source go to the resolve-links dialog
        /// (when the settings ask for it), and the ones resolved there are linked anew and recorded; then its
        /// references are polled.</summary>
        internal void InitializeLinks(DS.DsDocument oDoc, Document pDoc)
        {
            List<DS.RefInfo> links = GetLinks(pDoc);
            oDoc.InitializeReferences(new List<DS.RefInfo>(links));
            List<DS.RefInfo> unresolved = new List<DS.RefInfo>();
            oDoc.ValidateReferences(links, ref unresolved);
            if (0 < unresolved.Count && DS.Configuration.ResolveLinksOnOpen)
                ResolveLinks(oDoc, pDoc, links, unresolved);
            oDoc.StartReferencePolling();
        }

        /// <summary>The model's links (of Revit models and CAD files) as the references saved in it.</summary>
        internal static List<DS.RefInfo> GetLinks(Document pDoc)
        {
            List<DS.RefInfo> links = new List<DS.RefInfo>();
            foreach (Element pElem in new FilteredElementCollector(pDoc).OfClass(typeof(LinkElementType)))
            {
                LinkElementType pLink = (LinkElementType)pElem;
                if (null == pLink.ExternalFile || !(pLink is RevitLinkType || pLink is CADLinkType))
                    continue;
                string sPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(pLink.GetPath());
                DS.RefInfo info = new DS.RefInfo(RevitLinks.GetElementID(pLink));
                info.ReferencePath = DS.DocStorage.Instance.IsPathStartsWithMapppedDrive(sPath) ? DS.DocStorage.Instance.GetWorkDirPath(sPath, DS.DocType.RVTLink) : sPath;
                info.ElementID = pLink.Id;
                links.Add(info);
            }
            return links;
        }

        /// <summary>The resolve-links dialog for the model's links that are not resolved in the data source (the
        /// others shown as resolved).</summary>
        private void ResolveLinks(DS.DsDocument oDoc, Document pDoc, List<DS.RefInfo> links, List<DS.RefInfo> unresolved)
        {
            List<Link> toResolve = new List<Link>();
            List<Link> resolved = new List<Link>();
            foreach (DS.RefInfo info in links)
            {
                string sPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(((LinkElementType)pDoc.GetElement((ElementId)info.ElementID)).GetPath());
                if (unresolved.Contains(info))
                    toResolve.Add(new Link(toResolve.Count, Path.GetFileName(sPath), sPath, null, null, null, null, (ElementId)info.ElementID));
                else
                    resolved.Add(new Link(resolved.Count, Path.GetFileName(sPath), sPath, DS.DocStorage.Instance.GetDocumentODMAID(info.ReferencePath), sPath, null, null, (ElementId)info.ElementID));
            }

            ResolveLinksDialogPresentDocument = oDoc.AppFilePath;
            oDoc.IsResolveLinksDialogShownOnOpen = true;
            try
            {
                using (RevitResolveLinksDialog dlg = new RevitResolveLinksDialog(oDoc.AppFilePath, toResolve, resolved))
                {
                    if (DialogResult.OK != dlg.ShowDialog(m_pAppWindow))
                        return;
                    foreach (Link link in dlg.UpdatedLinks)
                    {
                        if (string.IsNullOrEmpty(link.PathPW))
                            continue;
                        DS.DsDocument oLinkDoc = DS.DocStorage.Instance.OpenDocumentByAppPath(link.PathPW, DS.DocStorage.Instance.GetTypeByExtension(Path.GetExtension(link.PathPW).ToLower()), true);
                        if (null != oLinkDoc)
                            RelinkReference(oDoc, (LinkElementType)pDoc.GetElement(link.ElementID), oLinkDoc);
                    }
                }
            }
            finally
            {
                ResolveLinksDialogPresentDocument = null;
            }
        }

        /// <summary>The link takes the file of the document of the data source, which becomes the model's reference
        /// there.</summary>
        internal void RelinkReference(DS.DsDocument oMasterDoc, LinkElementType pLink, DS.DsDocument oLinkDoc)
        {
            RevitLinkType pRevitLink = pLink as RevitLinkType;
            CADLinkType pCadLink = pLink as CADLinkType;
            if (null != pRevitLink)
                pRevitLink.LoadFrom(ModelPathUtils.ConvertUserVisiblePathToModelPath(oLinkDoc.AppFilePath), new WorksetConfiguration());
            else if (null != pCadLink)
                pCadLink.LoadFrom(oLinkDoc.AppFilePath);
            oMasterDoc.AttachReference(oLinkDoc, RevitLinks.GetElementID(pLink), false);
        }

        /// <summary>Whether one of the paths names the file of the other path.</summary>
        private static bool ContainsFileName(List<string> paths, string sPath)
        {
            foreach (string path in paths)
            {
                if (string.Equals(Path.GetFileName(path), Path.GetFileName(sPath), StringComparison.OrdinalIgnoreCase))
                    return true;
            }
            return false;
        }
    }

    #endregion

    #region Class CommandBase

    public partial class CommandBase
    {
        /// <summary>Runs the host's own command that this command took over.</summary>
        protected void DoStdCommandHandling()
        {
            // a menu command of the host's main window goes on to the window
            if (NativeHooks.PassOnMenuCommand())
                return;
            string id = ExecutedRibbonCommand;
            if (string.IsNullOrEmpty(id) || "USE_WM_COMMAND_STRCMD" == id)
                return;
            RevitPlugin.Instance.PostHostCommand(RevitCommandId.LookupCommandId(id));
        }
    }

    #endregion

    #region Class CommandsBinding

    public partial class CommandsBinding
    {
        /// <summary>A bound host command was run: the registered command runs in its place.</summary>
        private void BindingExecuteHandler(object sender, ExecutedEventArgs e)
        {
            string id = e.CommandId.Name;
            if (!DS.DocStorage.Instance.IntegrationEnabled || !CommandsRegistry.HasCommand(id))
            {
                RevitPlugin.Instance.PostHostCommand(e.CommandId);
                return;
            }
            CommandBase command = CommandsRegistry.GetCommand(id);
            DS.Logger.WriteTrace("CMD STARTED: " + command.GetType().Name);
            RevitPlugin.Instance.CommandInProgress = true;
            try
            {
                command.Execute();
            }
            finally
            {
                RevitPlugin.Instance.CommandInProgress = false;
                DS.Logger.WriteTrace("CMD ENDED: " + command.GetType().Name);
            }
        }
    }

    #endregion

    #region Class RevitEventsMngr

    public partial class RevitEventsMngr
    {
        private void ApplicationInitializedHandler(object sender, ApplicationInitializedEventArgs e)
        {
            RevitPlugin.Instance.ApplicationInitialized = true;
            if (!string.IsNullOrEmpty(RevitPlugin.Instance.DelayedOpenDocumentPath))
            {
                string path = RevitPlugin.Instance.DelayedOpenDocumentPath;
                RevitPlugin.Instance.DelayedOpenDocumentPath = "";
                RevitPlugin.Instance.GetUIApplication().OpenAndActivateDocument(path);
            }
        }

        private void ApplicationClosingHandler(object sender, ApplicationClosingEventArgs e)
        {
            DS.DocStorage.Instance.CloseAll();
        }

        private void DialogBoxShowingHandler(object sender, DialogBoxShowingEventArgs e)
        {
            if (RevitPlugin.Instance.DoNotPerformShowDlgEvent || RevitPlugin.Instance.ARI_SkipEventsProcessing)
                return;
            ProcessAnyErrorMessages(e.DialogId);
            if (RevitPlugin.Instance.OpenFromDiskOrRecentListStarted && DS.DocStorage.Instance.IntegrationEnabled
                && (e.DialogId == "TaskDialog_Confirm_Create_New_Local" || e.DialogId == "TaskDialog_File_Name_In_Use"))
                e.OverrideResult(ProcessCreateLocalCopyFromRecentList(e.DialogId));
        }

        private bool SkipEvents
        {
            get
            {
                return RevitPlugin.Instance.DoNotPerformOpenCloseEvents || RevitPlugin.Instance.ARI_SkipEventsProcessing || !DS.DocStorage.Instance.IntegrationEnabled;
            }
        }

        private void DocumentCreatingHandler(object sender, DocumentCreatingEventArgs e)
        {
        }

        private void DocumentCreatedHandler(object sender, DocumentCreatedEventArgs e)
        {
            RevitPlugin.Instance.CurDocAppID = IntPtr.Zero;
        }

        /// <summary>A file is about to open: one in the working directory is prepared from the data source.</summary>
        private void DocumentOpeningHandler(object sender, DocumentOpeningEventArgs e)
        {
            if (SkipEvents || string.IsNullOrEmpty(e.PathName))
                return;
            RevitPlugin.Instance.IsLastOpenOperationSuccessful = false;
            if (null != RevitPlugin.Instance.DocumentCreatedFromOpenEvent || !DS.DocStorage.Instance.IsPathPointsToWorkDir(e.PathName))
                return;
            DS.DsDocument oDoc = null;
            DS.ErrStatus res = DS.DocStorage.Instance.PrepareFileForOpening(e.PathName, Utils.GetDocumentTypeByPath(e.PathName), ref oDoc, true, false, false);
            if (DS.ErrStatus.Cancel == res)
                e.Cancel();
            else if (DS.ErrStatus.OK == res)
                RevitPlugin.Instance.DocumentCreatedFromOpenEvent = oDoc;
        }

        /// <summary>A file opened: its DMS document gets the host document's id, and a model of the data source its
        /// references.</summary>
        private void DocumentOpenedHandler(object sender, DocumentOpenedEventArgs e)
        {
            RevitPlugin.Instance.IsLastOpenOperationSuccessful = e.Status == RevitAPIEventStatus.Succeeded;
            DS.DsDocument oDoc = RevitPlugin.Instance.DocumentCreatedFromOpenEvent;
            RevitPlugin.Instance.DocumentCreatedFromOpenEvent = null;
            if (null == oDoc || null == e.Document)
                return;
            if (RevitPlugin.Instance.IsLastOpenOperationSuccessful)
            {
                oDoc.AppID = Utils.GetDocumentID(e.Document);
                if (oDoc.IsRemote)
                    RevitPlugin.Instance.InitializeLinks(oDoc, e.Document);
            }
            else
                oDoc.Close();
        }

        private void DocumentClosingHandler(object sender, DocumentClosingEventArgs e)
        {
            RevitPlugin.Instance.ClosingDocID = Utils.GetDocumentID(e.Document);
        }

        /// <summary>A document closed: its DMS document is checked in (or freed) and forgotten.</summary>
        private void DocumentClosedHandler(object sender, DocumentClosedEventArgs e)
        {
            IntPtr id = RevitPlugin.Instance.ClosingDocID;
            RevitPlugin.Instance.ClosingDocID = IntPtr.Zero;
            if (IntPtr.Zero == id || RevitPlugin.Instance.DoNotPerformOpenCloseEvents)
                return;
            if (RevitPlugin.Instance.CurDocAppID == id)
                RevitPlugin.Instance.CurDocAppID = IntPtr.Zero;
            DS.DocStorage.Instance.CloseDocument(id);
        }

        private void DocumentSavingHandler(object sender, DocumentSavingEventArgs e)
        {
            if (SkipEvents)
                return;
            RevitPlugin.Instance.CurDocAppID = Utils.GetDocumentID(e.Document);
        }

        /// <summary>A DMS document was saved: its server copy is brought up to date, unless a command does that.</summary>
        private void DocumentSavedHandler(object sender, DocumentSavedEventArgs e)
        {
            RevitPlugin.Instance.CurDocAppID = IntPtr.Zero;
            if (SkipEvents || RevitPlugin.Instance.UpdateServerCopyInProgress || e.Status != RevitAPIEventStatus.Succeeded)
                return;
            DS.DsDocument oDoc = DS.DocStorage.Instance.GetDocumentByAppID(Utils.GetDocumentID(e.Document));
            if (null != oDoc && oDoc.IsRemote && !oDoc.IsReadOnly)
                oDoc.UpdateServerCopy(false, DS.ARecType.None);
        }

        private void DocumentSavingAsHandler(object sender, DocumentSavingAsEventArgs e)
        {
            if (SkipEvents)
                return;
            RevitPlugin.Instance.SavedAsDoc = e.Document;
            RevitPlugin.Instance.OrigSaveAsPath = e.Document?.PathName;
        }

        private void DocumentSavedAsHandler(object sender, DocumentSavedAsEventArgs e)
        {
            RevitPlugin.Instance.SavedAsDoc = null;
        }

        private void DocumentSynchronizingWithCentralHandler(object sender, DocumentSynchronizingWithCentralEventArgs e)
        {
            RevitPlugin.Instance.IsLastSynchOperationSuccessful = false;
        }

        private void DocumentSynchronizedWithCentralHandler(object sender, DocumentSynchronizedWithCentralEventArgs e)
        {
            RevitPlugin.Instance.IsLastSynchOperationSuccessful = e.Status == RevitAPIEventStatus.Succeeded && !RevitPlugin.Instance.IsCommandFailed;
            RevitPlugin.Instance.IsCommandFailed = false;
        }

        // While the host prints or imports into a document, that document is the add-in's current one.
        private void DocumentPrintingHandler(object sender, DocumentPrintingEventArgs e)
        {
            RevitPlugin.Instance.CurDocAppID = Utils.GetDocumentID(e.Document);
        }

        private void DocumentPrintedHandler(object sender, DocumentPrintedEventArgs e)
        {
            RevitPlugin.Instance.CurDocAppID = IntPtr.Zero;
        }

        private void ViewPrintingHandler(object sender, ViewPrintingEventArgs e)
        {
        }

        private void ViewPrintedHandler(object sender, ViewPrintedEventArgs e)
        {
        }

        private void FileExportingHandler(object sender, FileExportingEventArgs e)
        {
            RevitPlugin.Instance.HandleExportEvent = !SkipEvents;
        }

        private void FileExportedHandler(object sender, FileExportedEventArgs e)
        {
            RevitPlugin.Instance.HandleExportEvent = false;
        }

        private void FileImportingHandler(object sender, FileImportingEventArgs e)
        {
            RevitPlugin.Instance.CurDocAppID = Utils.GetDocumentID(e.Document);
        }

        private void FileImportedHandler(object sender, FileImportedEventArgs e)
        {
            RevitPlugin.Instance.CurDocAppID = IntPtr.Zero;
        }

        /// <summary>Another view (maybe of another document) becomes active: the ribbon follows its document.</summary>
        private void ViewActivatingHandler(object sender, ViewActivatingEventArgs e)
        {
            RevitUI.ValidateRibbonState();
        }
    }

    #endregion
}
