/*
 * Acts as the plug-in's central object inside Revit. OnStartup stores the single instance and sets
 * the UI culture. It then builds the document handlers, command hook, project document manager and
 * browser view model, subscribes to application and document events, and registers the dockable
 * browser pane. Other classes reach this object through the static Instance and use its lazily
 * created accessors for the UI application, storage and server provider. It also maps local copies
 * to their central files and compares normalised document paths, resolving substituted drive
 * letters through QueryDosDevice, to tell whether a file is already open. OnShutdown logs off
 * connections and unsubscribes handlers, and most members assume OnStartup has already run.
 */
using System;
using System.Text;
using System.Linq;
using System.Windows;
using System.Reflection;
using System.Diagnostics;
using System.Windows.Interop;
using System.ComponentModel;
using System.IO;
using System.Globalization;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Autodesk.Revit.UI;
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;
using Autodesk.Revit.ApplicationServices;
using Autodesk.Revit.UI.Events;
using DmsApi.Interfaces;
using DmsApi.Storage;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Links;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.ProjectShare;
using SolriLia;
using ProjectPlugin.CommandHandlers;
using ProjectPlugin.ProjectEditors;
using ProjectPlugin.Parameters;
using ProjectPlugin.RevitServer;
using ProjectPlugin.Utils;
using UIFramework;

namespace ProjectPlugin
{
    /// <summary>
    /// Holds the state for one Revit session. Instance points at the object whose OnStartup ran
    /// last, and static helpers and other classes reach the session through it.
    /// </summary>
    class Application : IDisposable
    {
        public const string BentleyTabId = "PWRevitIntegr_ID";
        /// <summary>
        /// Default docked width and height that SetupDockedPaneMinSize applies when the caller
        /// passes no explicit size.
        /// </summary>
        const double DockedPaneMinWidth = 235;
        const double DockedPaneMinHeight = 200;

        /// <summary>
        /// Receives the document events subscribed in OnStartup. It is created there, so it is null
        /// until startup runs.
        /// </summary>
        private ProjectPlugin.CommandHandlers.Documents _docs;
        /// <summary>
        /// Set again on each Idling event, and disposed both in OnShutdown and in Dispose.
        /// </summary>
        private CommandsHook _hook;
        private ProjectPlugin.CommandHandlers.CommandHandlers _handlers;
        /// <summary>
        /// Installed as ObservableCommand.Observer near the end of OnStartup.
        /// </summary>
        private PwdiProjectCmdHandler _observer;
        /// <summary>
        /// Created in OnStartup with feature tracking and the session culture. Its CurrentProject
        /// changes reach the issues palette through pdm_PropertyChanged.
        /// </summary>
        private ProjectDocumentManager _pdm;
        /// <summary>
        /// Created in InitialiseUi. ReloadIssuesProject writes its CurrentProjectId, so it must
        /// exist before a project change is handled.
        /// </summary>
        public IssuesPalette IssuesPallete;

        /// <summary>
        /// Static, so the provider handed to the view model stays reachable for the whole process.
        /// Each OnStartup replaces it.
        /// </summary>
        private static IAppInfoProvider _appInfoProvider;
        private FeatureTracker _featureTracker;

        /// <summary>
        /// The handle goes into a static field, so the most recent constructor call decides what
        /// MainWindow returns. Passing IntPtr.Zero makes MainWindow fall back to the process main
        /// window handle.
        /// </summary>
        public Application(IntPtr mainWindow)
        {
            _mainWindow = mainWindow;
        }

        /// <summary>
        /// Gets revit app info provider
        /// </summary>
        public class RevitAppInfoProvider : IAppInfoProvider
        {
            /// <summary>
            /// Gets the abbreviated application name to send to Feature Tracking
            /// API. Examples: "Inventor"
            /// </summary>
            public string AppName
            {
                get { return "Revit"; }
            }

            /// <summary>
            /// Gets the full application name to send to the Open with ProjectWise 
            /// API. Examples "AutoCAD", "MicroStation"
            /// </summary>
            public String AppFullName
            {
                // Combines name and year when the year is positive; with the current values this
                // gives "Revit 2020". A year of zero or less yields just "Revit".
                get {
                    if (VersionYear > 0) {
                        return String.Format("{0} {1}", AppName, VersionYear);
                    }
                    else {
                        return AppName;
                    }
                }
            }

            /// <summary>
            /// Gets the application version year to send to the Open with ProjectWise API.
            /// </summary>
            public int VersionYear {
                get {
                    // A fixed value, so AppFullName resolves to "Revit 2020".
                    return 2020;
                }
            }
        }        

        /// <summary>
        /// Adapter that stamps every feature usage record with the application name fixed at
        /// construction, then passes the record to Dms.Provider.
        /// </summary>
        private class FeatureTracker : IFeatureTrackingProvider
        {
            private readonly string _featureTrackingAppName;

            public FeatureTracker(string appName)
            {
                _featureTrackingAppName = appName;
            }

            #region IFeatureTrackingProvider Members
            /// <summary>
            /// odmaid defaults to null for usage not tied to a document. It is forwarded unchanged.
            /// </summary>
            public void TrackFeatureUsage(string feature, string odmaid = null)
            {
                Dms.Provider.RecordFeatureUsageWithDocument(_featureTrackingAppName,
                                                            feature,
                                                            odmaid);
            }
            #endregion
        }

        // Necessary for viewmodel - Belongs to PwdiProjectBrowser
        public ProjectBrowserViewModel ProjectViewModel { get; set; }

        // Application Version templating
        public static System.Version DllVersion
        {
            get
            {
                // Reads the version of the assembly containing this code, not the version of the
                // host.
                return Assembly.GetExecutingAssembly().GetName().Version;
            }
        }

        // To access the calling plugin from other classes.
        public static Application Instance { get; private set; }

        // The pwdi project browser pane id to allow accessing the pane class instance.
        public DockablePaneId PwdiProjectBrowserId { get; private set; }

        public ProjectPlugin.CommandHandlers.Documents Documents
        {
            get { return _docs; }
        }

        public CommandsHook CommandsHook
        {
            get { return _hook; }
        }

        // To access the underlying DMS API.
        private DocumentStorage _storage;
        public DocumentStorage Storage
        {
            // Created on first access and reused afterwards. Dispose releases it only if it was
            // ever created.
            get
            {
                if (_storage == null)
                {
                    _storage = new DocumentStorage(Dms.Provider);
                }
                return _storage;
            }
        }

        public ProjectWindow ProjectBrowser { get; private set; }

        public UIControlledApplication UiControlledApplication { get; private set; }

        private UIApplication _uiIApp;
        public UIApplication UIApp
        {
            // Reads the private field m_uiapplication of UiControlledApplication by reflection, so
            // OnStartup must have set UiControlledApplication or this throws. Only a non-null
            // result is cached, so a null lookup is repeated on the next call.
            get
            {
                if (_uiIApp == null)
                {
                    var _uiApplicationButReallyAnLower = UiControlledApplication.GetType().GetField("m_uiapplication", BindingFlags.NonPublic | BindingFlags.Instance);
                    _uiIApp = _uiApplicationButReallyAnLower.GetValue(UiControlledApplication) as UIApplication;
                }
                return _uiIApp;
            }
        }

        Autodesk.Revit.ApplicationServices.Application _appSevicesApplication;
        public Autodesk.Revit.ApplicationServices.Application ApplicationServicesApp
        {
            get
            {
                // Same pattern for the services-level application, read from the private
                // m_application field of ControlledApplication. The value is cached once it is
                // non-null.
                if (_appSevicesApplication == null)
                {
                    var icontrolledApp = UiControlledApplication.ControlledApplication;
                    var appField = icontrolledApp.GetType().GetField("m_application", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance);
                    _appSevicesApplication = appField.GetValue(icontrolledApp) as Autodesk.Revit.ApplicationServices.Application;
                }
                return _appSevicesApplication;
            }
        }

        /// <summary>
        /// Gets the assembly directory
        /// </summary>
        public static string AssemblyDirectory
        {
            get
            {
                UriBuilder uri = new UriBuilder(Assembly.GetExecutingAssembly().CodeBase);
                return Path.GetDirectoryName(Uri.UnescapeDataString(uri.Path));
            }
        }

        /// <summary>
        /// The order of the steps matters because later objects take earlier ones. The culture
        /// feeds both managers, the feature tracker feeds _pdm, and the view model feeds the
        /// browser window built in InitialiseUi. Instance is set first so code reached from these
        /// constructors can use Application.Instance. The method returns Succeeded unless a step
        /// throws.
        /// </summary>
        public Result OnStartup(UIControlledApplication application)
        {
            Application.Instance = this;
            this.UiControlledApplication = application;
            
            _appInfoProvider = new RevitAppInfoProvider();            

            // One culture, taken from Dms.Provider, is applied to both string tables and to _pdm,
            // so all texts share one language.
            var culture = CultureInfo.GetCultureInfo(Dms.Provider.CurrentWinCultureCode);
            LocalizedStrings.Culture = culture;
            PwdiProject.LocalizedString.Culture = culture;

            ProjectShareAPI.Initialise(RevitApplication.ConnectEnvironment);

            _docs = new ProjectPlugin.CommandHandlers.Documents(application);
            _hook = new CommandsHook();            
            _handlers = new ProjectPlugin.CommandHandlers.CommandHandlers(_hook, this);
            // The tracking name is the host's VersionName, a space, and the suffix constant.
            _featureTracker = new FeatureTracker(application.ControlledApplication.VersionName + " " +
                                                 FeatureTrackingIds.ApplicationSuffix);
            _pdm = new ProjectDocumentManager {FeatureTracking = _featureTracker};
            _pdm.PropertyChanged += pdm_PropertyChanged;
            _pdm.Culture = culture;
            ProjectViewModel = new ProjectBrowserViewModel(_pdm, new RevitParametersProvider(),
                                                           new LinkReloader(), 
                                                            _appInfoProvider, MainWindow);
            // Installs a message box provider; OnShutdown removes it again with
            // Ump.RemoveMessageProvider.
            Ump.SetupMessageboxProvider(new MessageProvider());            

            // Register application
            application.ApplicationClosing += new EventHandler<ApplicationClosingEventArgs>(Application_ApplicationClosing);
            // Each of these application handlers has a matching removal in OnShutdown.
            application.DialogBoxShowing += new EventHandler<DialogBoxShowingEventArgs>(Application_DialogBoxShowing);
            application.Idling += new EventHandler<IdlingEventArgs>(Application_Idling);
            application.ViewActivated += new EventHandler<ViewActivatedEventArgs>(Application_ViewActivated);
            application.ViewActivating += new EventHandler<ViewActivatingEventArgs>(Application_ViewActivating);

            // Application events
            application.ControlledApplication.DocumentChanged += new EventHandler<DocumentChangedEventArgs>(_docs.DocumentChangedHandler);
            // Document-level events are routed to the Documents instance rather than handled here.
            // The instance must stay the same for the removals in OnShutdown to match.
            application.ControlledApplication.DocumentClosed += new EventHandler<DocumentClosedEventArgs>(_docs.DocumentClosedHandler);
            application.ControlledApplication.DocumentClosing += new EventHandler<DocumentClosingEventArgs>(_docs.DocumentClosingHandler);
            application.ControlledApplication.DocumentOpened += new EventHandler<DocumentOpenedEventArgs>(_docs.DocumentOpenedHandler);
            application.ControlledApplication.DocumentOpening += new EventHandler<DocumentOpeningEventArgs>(_docs.DocumentOpeningHandler);
            application.ControlledApplication.DocumentPrinted += new EventHandler<DocumentPrintedEventArgs>(_docs.DocumentPrintedHandler);
            application.ControlledApplication.DocumentPrinting += new EventHandler<DocumentPrintingEventArgs>(_docs.DocumentPrintingHandler);
            application.ControlledApplication.DocumentSaved += new EventHandler<DocumentSavedEventArgs>(_docs.DocumentSavedHandler);
            application.ControlledApplication.DocumentSavedAs += new EventHandler<DocumentSavedAsEventArgs>(_docs.DocumentSavedAsHandler);
            application.ControlledApplication.DocumentSaving += new EventHandler<DocumentSavingEventArgs>(_docs.DocumentSavingHandler);
            application.ControlledApplication.DocumentSavingAs += new EventHandler<DocumentSavingAsEventArgs>(_docs.DocumentSavingAsHandler);
            application.ControlledApplication.FamilyLoadedIntoDocument += new EventHandler<FamilyLoadedIntoDocumentEventArgs>(_docs.FamilyLoadedIntoDocumentHandler);
            application.ControlledApplication.FileExporting += new EventHandler<FileExportingEventArgs>(_docs.FileExportingHandler);
            application.ControlledApplication.FileImported += new EventHandler<FileImportedEventArgs>(_docs.FileImportedHandler);
            application.ControlledApplication.FileImporting += new EventHandler<FileImportingEventArgs>(_docs.FileImportingHandler);
            application.ControlledApplication.FileExported += new EventHandler<FileExportedEventArgs>(_docs.FileExportedHandler);
            application.ControlledApplication.ViewPrinted += new EventHandler<ViewPrintedEventArgs>(_docs.ViewPrintedHandler);
            application.ControlledApplication.ViewPrinting += new EventHandler<ViewPrintingEventArgs>(_docs.ViewPrintingHandler);
            application.ControlledApplication.DocumentSynchronizedWithCentral += new EventHandler<DocumentSynchronizedWithCentralEventArgs>(_docs.DocumentSynchronizedWithCentral);
            application.ControlledApplication.DocumentSynchronizingWithCentral += new EventHandler<DocumentSynchronizingWithCentralEventArgs>(_docs.DocumentSynchronizingWithCentral);

            // Initialise the ui
            InitialiseUi(application);

            // Hook the application into the the command observer
            _observer = new PwdiProjectCmdHandler();
            // Set after the handlers and UI exist. From here on, observable commands report to
            // _observer.
            ObservableCommand.Observer = _observer;
            
            IntegrationServices.Basic.ARI_SkipEventsProcessing = false;

            Dms.Provider.WriteWarning("Revit advanced integration is initialized for " + application.ControlledApplication.VersionName);
            return Result.Succeeded;
        }

        /// <summary>
        /// Points the issues palette at the connected project id of the current project. It clears
        /// the id when there is no active document, the active document has no project item, or
        /// there is no current project. Because of the ?. operator, a missing active UI document
        /// yields null and takes the clearing branch.
        /// </summary>
        public void ReloadIssuesProject()
        {
            if (UIApp.ActiveUIDocument?.Document.GetProjectItem(false, false, false) != null
                && ProjectDocManager.CurrentProject != null)
            {
                IssuesPallete.CurrentProjectId = ProjectDocManager.CurrentProject.Project.ConnectProjectId;
            }
            else
            {
                IssuesPallete.CurrentProjectId = null;
            }
        }

        private void pdm_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Acts only on CurrentProject and ignores other property changes. The name is taken
            // from an expression, so it follows a rename of the property.
            if (e.PropertyName == PropertySupport.ExtractPropertyName(() => ProjectDocManager.CurrentProject))
            {
                ReloadIssuesProject();
            }
        }

        private void InitialiseUi(UIControlledApplication application)
        {
            // The same GUID identifies the pane provider and the DockablePaneId, which is how
            // GetDockablePane later finds this pane through PwdiProjectBrowserId.
            var id = new Guid("DF5279F4-2A1F-4C9B-ACD9-7358A153CBDD");
            var dockablePaneProviderBrowser = new ProjectPalette(id,this);
            IssuesPallete = new IssuesPalette(this);
            var issueHelper = new WindowInteropHelper(IssuesPallete);
            // Setting the WPF owner to the host main window handle ties the palette to that
            // window, so it stays above it and minimises with it.
            issueHelper.Owner = MainWindow;
            PwdiProjectBrowserId = new DockablePaneId(id);
            // The pane title comes from LocalizedStrings, so the culture must already be set, as
            // OnStartup does.
            application.RegisterDockablePane(PwdiProjectBrowserId, LocalizedStrings.ProjectWise, (IDockablePaneProvider)dockablePaneProviderBrowser);

            // Built only after ProjectViewModel exists, because the window receives that view
            // model.
            ProjectBrowser = new ProjectWindow(ProjectViewModel);

            var dialogHelper = new WindowInteropHelper(this.ProjectBrowser);
            dialogHelper.Owner = MainWindow;

            // Gives the presentation assembly the same DMS provider this plug-in uses.
            PwdiProjectPresentationDms.Dms.Provider = Dms.Provider;
        }
        
        private void Application_ViewActivating(object sender, ViewActivatingEventArgs e)
        {
        }

        /// <summary>
        /// On each view change the docked pane minimum size is reapplied. When the browser window
        /// is visible, it is hidden, the dockable pane is shown instead, and the project item of
        /// the new active document is requested. A document whose project was earlier rejected at
        /// login returns before that request, and so also skips the issues palette and command
        /// availability refresh at the end.
        /// </summary>
        private void Application_ViewActivated(object sender, ViewActivatedEventArgs e)
        {
            SetupPanels();

            // Encapsulating the 'active document managment'.
            // Checking whether the new active document is a connected one.
            if (ProjectBrowser.Visibility == Visibility.Visible)
            {
                // we hide it indeed to update the project list forcibly
                ProjectBrowser.HideWindow();

                var pane = UIApp.GetDockablePane(PwdiProjectBrowserId);
                pane.Show();
                // Called again because the pane has just been shown, and SetupPanels only acts on
                // a shown pane.
                SetupPanels();

                // if the document was previously rejected for login we should not repeat
                // the login procedure!
                if (Documents.ProjectRejectedToLogin != null)
                {
                    string projPath = e.Document.GetAssociatedProject();
                    if (!string.IsNullOrEmpty(projPath))
                    {
                        ProjectId projId = new ProjectId(projPath);
                        // The comparison uses only the Odmaid of the ProjectId built from the
                        // document's associated project path.
                        if (projId.Odmaid == Documents.ProjectRejectedToLogin.Odmaid)
                        {
                            return;
                        }
                    }
                }
                // Reached only in the visible-browser branch; the flag arguments are passed as
                // given.
                e.Document.GetProjectItem(false, true, true);
            }

            ReloadIssuesProject();
            if (ProjectViewModel != null)
            {
                ProjectViewModel.UpdateCommandsAvailability();
            }
        }
               
        /// <summary>
        /// Runs on every Idling event, so the hook is re-set each time the host goes idle, not just
        /// once.
        /// </summary>
        private void Application_Idling(object sender, IdlingEventArgs e)
        {
            // The hook must not be set across the whole plugin as subsequent exceptions will most probably require 
            // restarting revit.
            _hook.SetHook();
        }

        /// <summary>
        /// Lets other parts of the plug-in observe dialog boxes without subscribing to the host
        /// directly. Application_DialogBoxShowing raises it with the host's sender and arguments.
        /// </summary>
        public event EventHandler<DialogBoxShowingEventArgs> DialogBoxShowing;

        private void Application_DialogBoxShowing(object sender, DialogBoxShowingEventArgs e)
        {         
            // With no subscribers nothing happens, and the host's own handling of the dialog is
            // left untouched.
            if (DialogBoxShowing != null)
            {
                DialogBoxShowing(sender, e);
            }
        }

        private void Application_ApplicationClosing(object sender, ApplicationClosingEventArgs e)
        { 
        }

        /// <summary>
        /// Only warns when a command is still running, then proceeds anyway. It logs out each
        /// logged-in connection, removes the subscriptions, disposes the hook and removes the
        /// message provider.
        /// </summary>
        public Result OnShutdown(UIControlledApplication application)
        {
            // Check if there are any executing commands before we shut down
            if (InCommandState.Executing)
            {
                Ump.Provider.MsgBox(LocalizedStrings.PWintegratedCmdIsinProgress,
                    LocalizedStrings.Warning, MessageBoxButton.OK, MessageBoxImage.Warning);
            }

            // Log off any logged-in connections.
            foreach (IConnection connection in Dms.Provider.Connections)
            {
                if (connection.IsLoggedIn)
                {
                    // A failed logout is logged as a warning and the loop moves on to the next
                    // connection.
                    if (!connection.Logout())
                    {
                        Dms.Provider.WriteWarning("Cannot close connection");
                    }
                }
            }
            
            // Unregister all application handlers
            application.ApplicationClosing -= new EventHandler<ApplicationClosingEventArgs>(Application_ApplicationClosing);
            // Removal works with a fresh delegate instance because delegates compare equal when
            // target and method match.
            application.DialogBoxShowing -= new EventHandler<DialogBoxShowingEventArgs>(Application_DialogBoxShowing);
            application.Idling -= new EventHandler<IdlingEventArgs>(Application_Idling);
            application.ViewActivated -= new EventHandler<ViewActivatedEventArgs>(Application_ViewActivated);
            application.ViewActivating -= new EventHandler<ViewActivatingEventArgs>(Application_ViewActivating);

            // Unregister the document events while closing the software
            application.ControlledApplication.DocumentChanged -= new EventHandler<DocumentChangedEventArgs>(_docs.DocumentChangedHandler);
            // Each removal mirrors a subscription in OnStartup against the same _docs instance.
            application.ControlledApplication.DocumentClosed -= new EventHandler<DocumentClosedEventArgs>(_docs.DocumentClosedHandler);
            application.ControlledApplication.DocumentClosing -= new EventHandler<DocumentClosingEventArgs>(_docs.DocumentClosingHandler);
            application.ControlledApplication.DocumentOpened -= new EventHandler<DocumentOpenedEventArgs>(_docs.DocumentOpenedHandler);
            application.ControlledApplication.DocumentOpening -= new EventHandler<DocumentOpeningEventArgs>(_docs.DocumentOpeningHandler);
            application.ControlledApplication.DocumentPrinted -= new EventHandler<DocumentPrintedEventArgs>(_docs.DocumentPrintedHandler);
            application.ControlledApplication.DocumentPrinting -= new EventHandler<DocumentPrintingEventArgs>(_docs.DocumentPrintingHandler);
            application.ControlledApplication.DocumentSaved -= new EventHandler<DocumentSavedEventArgs>(_docs.DocumentSavedHandler);
            application.ControlledApplication.DocumentSavedAs -= new EventHandler<DocumentSavedAsEventArgs>(_docs.DocumentSavedAsHandler);
            application.ControlledApplication.DocumentSaving -= new EventHandler<DocumentSavingEventArgs>(_docs.DocumentSavingHandler);
            application.ControlledApplication.DocumentSavingAs -= new EventHandler<DocumentSavingAsEventArgs>(_docs.DocumentSavingAsHandler);
            application.ControlledApplication.FamilyLoadedIntoDocument -= new EventHandler<FamilyLoadedIntoDocumentEventArgs>(_docs.FamilyLoadedIntoDocumentHandler);
            application.ControlledApplication.FileExporting -= new EventHandler<FileExportingEventArgs>(_docs.FileExportingHandler);
            application.ControlledApplication.FileImported -= new EventHandler<FileImportedEventArgs>(_docs.FileImportedHandler);
            application.ControlledApplication.FileImporting -= new EventHandler<FileImportingEventArgs>(_docs.FileImportingHandler);
            application.ControlledApplication.FileExported -= new EventHandler<FileExportedEventArgs>(_docs.FileExportedHandler);
            application.ControlledApplication.ViewPrinted -= new EventHandler<ViewPrintedEventArgs>(_docs.ViewPrintedHandler);
            application.ControlledApplication.ViewPrinting -= new EventHandler<ViewPrintingEventArgs>(_docs.ViewPrintingHandler);
          
            // Cancel the background hook
            _hook.Dispose();

            Ump.RemoveMessageProvider();

            return Result.Succeeded;
        }

        public void RaiseCurrentObjectUpdated()
        {
        }

        /// <summary>
        /// Gets the backing document for the currently selected project, or null if no project is selected.
        /// </summary>
        public ProjectDocument ProjectDocument
        {
            get
            {
                // Null when the view model or its manager is missing; otherwise the manager's
                // CurrentProject, which may itself be null.
                return ProjectViewModel == null ||
                       ProjectViewModel.ProjectDocManager == null
                           ? null
                           : ProjectViewModel.ProjectDocManager.CurrentProject;
            }
        }
        public ProjectDocumentManager ProjectDocManager
        {
            get
            {
                // Goes through ProjectViewModel, so it is null until OnStartup creates the view
                // model.
                return ProjectViewModel == null ? null : ProjectViewModel.ProjectDocManager;
            }
        }
        /// <summary>
        /// Shared by all instances and written by the constructor.
        /// </summary>
        static IntPtr _mainWindow = IntPtr.Zero;

        public static IntPtr MainWindow
        {
            get
            {
                // Falls back to the process main window handle whenever no handle was given.
                return _mainWindow != IntPtr.Zero ? _mainWindow : Process.GetCurrentProcess().MainWindowHandle;
            }
        }

        RevitServerProvider _revitServer;
        public RevitServerProvider RevitServer
        {
            get
            {
                if (_revitServer == null)
                {
                    // Created on first use with the host version number. It needs UIApp, so it is
                    // only valid after OnStartup.
                    _revitServer = new RevitServerProvider(UIApp.Application.VersionNumber);
                }
                return _revitServer;
            }
        }            

        Assembly _imprAssembly = null;
        /// <summary>
        /// Remembers a failed search, so the loaded applications are scanned at most once whether
        /// or not a match is found.
        /// </summary>
        bool _noImprAssembly = false;
        public Assembly ImprAssembly
        {
            get
            {
                if (_noImprAssembly)
                {
                    return null;
                }
                if (null != _imprAssembly)
                {
                    return _imprAssembly;
                }
                // Matches each loaded application by its exact full type name. The loop does not
                // stop at a match, so if several match, the last one's assembly is kept.
                foreach (var app in Instance.UIApp.LoadedApplications)
                {
                    if (app.GetType().FullName == "Revit.DwgDgnConverter.ExportApplication")
                    {
                        _imprAssembly = app.GetType().Assembly;
                        Dms.Provider.WriteWarning("i-Model plug-in is found");
                    }
                }
                _noImprAssembly = _imprAssembly == null;
                if (_noImprAssembly)
                {
                    Dms.Provider.WriteWarning("i-Model plug-in is NOT found");
                }

                return _imprAssembly;
            }
        }

        /// <summary>
        /// This method replaces document path with network path
        /// </summary>
        /// if path of disk is not mapped returns empty string
        /// projectWisePath - path delivered by Revit in back slash format
        internal static string FixProjectWiseDocumentRealPath(string docPath)
        {
            // Paths that fail the DMS check return an empty string; GetCentralFilePath treats an
            // empty result as "keep the stored path".
            if (!docPath.LooksLikeDmsPath())
            {
                return "";
            }
            
            string drivePath;
            try
            {
                // GetPathRoot throws on malformed input, and any exception gives an empty string.
                // A relative path such as folder\a.rvt has an empty root and also returns "".
                drivePath = Path.GetPathRoot(docPath);
            }
            catch (Exception)
            {
                //Throwns exception for network path
                return "";
            }
            
            if (string.IsNullOrEmpty(drivePath))
            {
                return "";
            }
            // "X:\" becomes "X:", the drive name form that QueryDosDevice takes.
            drivePath = drivePath.Replace(@"\", "");

            // 260 characters is the buffer size for the device target, and a nonzero return means
            // the query succeeded.
            StringBuilder realPath = new StringBuilder(260);
            // Only a target beginning with \??\, as for a drive created by subst, is a plain
            // file-system path. In that case "X:\" in docPath is replaced by the text after that
            // four-character prefix. Other targets, such as network redirector devices, leave
            // docPath unchanged.
            if (Win32.QueryDosDevice(drivePath, realPath, 260) != 0 &&
                realPath.ToString().StartsWith(@"\??\"))
            {
                string path = realPath.ToString().Substring(4);
                docPath = docPath.Replace(drivePath + @"\", path);
            }
            return docPath;
        }

        /// <summary>
        /// This method convert document path in back slash format to its full network path
        /// We cannot use Path.GetFullPath because doc path might has network path. Path.GetFullPath fails in this case
        /// docPathName - path in back slash format
        /// </summary>
        private string GetDocumentProjectPath(string docPathName, RepositoryType repoType)
        {
            // Revit Server and cloud model paths are not file-system paths, so they skip
            // GetFullPath and are compared as given.
            if (RevitServerProvider.LooksLikeRevitServerPath(docPathName) || RevitUtils.IsA360Path(docPathName))
            {
                return docPathName;
            }
            try
            {
                // GetFullPath normalises relative parts and separators so paths compare textually.
                // For SSCWIP repositories the result is further mapped by
                // FixProjectWiseDocumentRealPath, which can return an empty string;
                // IsDocumentOpened then skips that document.
                string path = Path.GetFullPath(docPathName);
                if (RepositoryType.SSCWIP == repoType)
                {
                    // we need to get this path because '.fullname' gives local path of SSC WIP documents
                    path = FixProjectWiseDocumentRealPath(path);
                }
                return path;
            }
            catch
            {
                // On any exception the error is logged and the original string is returned, so the
                // comparison still runs on the raw path.
                Dms.Provider.WriteError("Unexpected path format:" + docPathName);
            }
            return docPathName;
        }

        /// <summary>
        /// Returns true when any open document with an active view has the same normalised path as
        /// localPath, ignoring case. It also returns true when such a document is a local copy
        /// whose central model path matches. URL repository types skip normalisation of localPath
        /// because they are not file paths.
        /// </summary>
        public bool IsDocumentOpened(string localPath, RepositoryType repoType)
        {
            if (!(RepositoryType.SwUrl == repoType || RepositoryType.PwUrl == repoType))
            {
                localPath = Path.GetFullPath(localPath);
            }

            foreach (var doc in UIApp.Application.Documents.Cast<Document>())
            {
                // Documents without an active view, or with no saved path, are never compared.
                if (doc.ActiveView != null && !string.IsNullOrEmpty(doc.PathName))
                {
                    string docPathName = GetDocumentProjectPath(doc.PathName, repoType);
                    if (!string.IsNullOrEmpty(docPathName))
                    {
                        if (string.Equals(docPathName, localPath, StringComparison.OrdinalIgnoreCase))
                        {
                            return true;
                        }
                        // check if it is a local copy, get its central model path and compare
                        if (doc.IsLocalCopy())
                        {
                            ModelPath path = doc.GetWorksharingCentralModelPath();
                            if (path != null)
                            {
                                // The central model path is converted to its user-visible string
                                // and normalised by the same rules as the document path before it
                                // is compared.
                                string centralFileName = ModelPathUtils.ConvertModelPathToUserVisiblePath(path);
                                if (!string.IsNullOrEmpty(centralFileName))
                                {
                                    centralFileName = GetDocumentProjectPath(centralFileName, repoType);
                                    if (!string.IsNullOrEmpty(centralFileName))
                                    {
                                        if (string.Equals(centralFileName, localPath, StringComparison.OrdinalIgnoreCase))
                                        {
                                            return true;
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Maps a local copy's file name to its central file path. Keys use the default
        /// case-sensitive comparer, so names that differ only in case are separate entries.
        /// </summary>
        readonly Dictionary<string, string> _localCopiesMap = new Dictionary<string, string>();

        /// <summary>
        /// Registers local copy in local file system under central file name
        /// </summary>
        /// <param name="sFileName">Unique name of local file</param>
        /// <param name="centralFileName">Pathname of central file</param>
        /// <returns>None</returns>
        public void RegisterLocalCopy(String sFileName, String centralFileName)
        {
            Dms.Provider.WriteTrace("Registering local copy " + sFileName + "for central file " + centralFileName);

            string sCentralFileName;
            // A repeated registration replaces the stored central path instead of throwing, as
            // Dictionary.Add would for a duplicate key.
            if (_localCopiesMap.TryGetValue(sFileName, out sCentralFileName))
            {
                // it should never happen
                _localCopiesMap[sFileName] = centralFileName;
                return;
            }
            _localCopiesMap.Add(sFileName, centralFileName);
        }

        /// <summary>
        /// Unregisters local copy in local file system under central file name
        /// </summary>
        /// <param name="sFileName">Unique name of local file</param>
        /// <returns>None</returns>
        public void UnRegisterLocaLCopy(String sFileName)
        {
            Dms.Provider.WriteTrace("Un-registering local copy " + sFileName);
            // Names that were never registered are ignored.
            if (_localCopiesMap.ContainsKey(sFileName))
            {
                _localCopiesMap.Remove(sFileName);
            }
        }

        /// <summary>
        /// Returns pathname of central file if given file was downloaded as OTF, null otherwise
        /// </summary>
        /// <param name="sFileName">Unique name of local file</param>
        /// <returns>Pathname of central file</returns>
        public string GetCentralFilePath(String sFileName)
        {
            string centralFileName;
            // For a name that was never registered, TryGetValue leaves centralFileName null, and
            // null is returned. A registered path is replaced by its real path only when
            // FixProjectWiseDocumentRealPath gives a non-empty result; otherwise the stored value
            // is returned.
            if (_localCopiesMap.TryGetValue(sFileName, out centralFileName))
            {
                // it may have network path
                string network = FixProjectWiseDocumentRealPath(centralFileName);
                if (!string.IsNullOrEmpty(network))
                {
                    centralFileName = network;
                }
            }
            return centralFileName;
        }

        /// <summary>
        /// Logs feature usage record for this plug-in.
        /// </summary>
        /// <param name="feature">name of feature used</param>
        /// <param name="odmaid">associated ODMA ID, if available</param>
        public void TrackFeatureUsage(string feature, string odmaid = null)
        {
           // Needs _featureTracker, which only OnStartup creates.
           _featureTracker.TrackFeatureUsage(feature, odmaid); 
        }

        /// <summary>
        /// Checks if application window exists
        /// </summary>
        /// <returns>True if main window of Revit <see langword="exists"/> </returns>
        public bool IsAlive
        {
            get
            {
                // An active UI document is enough to show that the host is alive. Otherwise,
                // reading MainWindowExtents serves as a probe: if it throws, the window is taken
                // as closed and false is returned. If it succeeds, the extents are logged and true
                // is returned.
                if (Instance.UIApp.ActiveUIDocument != null)
                {
                    return true;
                }
                try
                {
                    Dms.Provider.WriteError("App window:" + Instance.UIApp.MainWindowExtents);
                }
                catch
                {
                    Dms.Provider.WriteError("Application was closed");
                    return false;
                }
                return true;
            }
        }

        /// <summary>
        /// Does nothing without an active UI document, and applies the minimum size only while the
        /// pane is shown.
        /// </summary>
        internal void SetupPanels()
        {
            // return if there is no document yet (iov)
            if (UIApp.ActiveUIDocument == null)
            {
                return;
            }
            var pane = UIApp.GetDockablePane(PwdiProjectBrowserId);
            if (pane.IsShown())
            {
                SetupDockedPaneMinSize(pane);
            }
        }

        void SetupDockedPaneMinSize(DockablePane pane, double? minWidth = null, double? minHeight = null)
        {
            // Uses reflection on the host main window to find the pane's anchor by GUID through
            // FindAnchor, then sets DockMinHeight and DockMinWidth where those properties exist. A
            // missing window or anchor ends the method quietly. Null arguments fall back to a
            // height of 200 and a width of 235.
            var mw = UIFramework.MainWindow.getMainWnd();
            if (null == mw)
            {
                return;
            }
            // calling FindAnchor with guid
            var dockPane = mw.GetType().InvokeMember("FindAnchor", BindingFlags.InvokeMethod, null, mw, new object[] { pane.Id.Guid });
            if (dockPane != null)
            {
                var minHeightProperty = dockPane.GetType().GetProperty("DockMinHeight");
                var minWidthProperty = dockPane.GetType().GetProperty("DockMinWidth");
                if ((minHeightProperty != null) || (minWidthProperty != null))
                {
                    if (null != minHeightProperty)
                    {
                        minHeightProperty.SetValue(dockPane, minHeight.HasValue ? minHeight.Value : DockedPaneMinHeight);
                    }
                    if (null != minWidthProperty)
                    {
                        minWidthProperty.SetValue(dockPane, minWidth.HasValue ? minWidth.Value : DockedPaneMinWidth);
                    }
                    // only fiddle with the visibility of the selected and visible pane.
                    var parent = dockPane.GetType().GetProperty("Parent")?.GetValue(dockPane);
                    var selectedContent = parent?.GetType().GetProperty("SelectedContent")?.GetValue(parent);
                    // A reference comparison: the pane is cycled only when it is the selected
                    // content of its parent, so a pane that sits behind another tab is not brought
                    // forward.
                    if (selectedContent != null && selectedContent == dockPane)
                    {
                        // Hide with false followed by Show cycles the pane after its minimum sizes
                        // are changed.
                        dockPane.GetType().InvokeMember("Hide", BindingFlags.InvokeMethod, null, dockPane, new object[] { false });
                        dockPane.GetType().InvokeMember("Show", BindingFlags.InvokeMethod, null, dockPane, null);
                    }
                }
            }
        }

        #region IDisposable
        /// <summary>
        /// Disposes the hook, which OnShutdown also disposes, and the storage only if it was ever
        /// created. _hook must exist, so OnStartup must have run first.
        /// </summary>
        public void Dispose()            
        {
            _hook.Dispose();
            _storage?.Dispose();
        }

        #endregion
    }
}
