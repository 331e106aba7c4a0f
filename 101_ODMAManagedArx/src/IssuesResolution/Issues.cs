/*
 * Owns the single issues palette and the project it shows. The static Instance is created on first
 * use of the class, and its constructor runs the one-time setup: provider initialization with the
 * region code, culture copying, observer registration, then palette creation. The irs command
 * toggles the palette and SetConnectedProject records a project id; both then refresh the list,
 * which binds a project only when the palette is visible, a user is signed in and a project id is
 * set.
 */
using Autodesk.AutoCAD.ApplicationServices;
using Autodesk.AutoCAD.Runtime;
using Autodesk.AutoCAD.Windows;
using IssuesPresentation;
using System;
using System.Drawing;
using System.Windows.Forms.Integration;

namespace IssuesResolution
{
    public class Issues
    {
        private static PaletteSet _palette = null;
        private static string _connectedProjectId;
        private bool _initialized = false;
        private static IssuesListCtrl _irsControl = null;

        public static Issues Instance = new Issues();

        private Issues() 
        {
            Initialize();
        }

        // Make all the relevent initializations (Provider first)
        // The palette is created here as well
        private void Initialize()
        {
            // The flag turns the later calls from IRS and SetConnectedProject into no-ops once the
            // constructor has run setup.
            if (_initialized)
                return;

            _initialized = true;
            _connectedProjectId = "";

            IssuesProvider.IrsClient.Initialise(BuddyCode.CurrentBuddyCode, new SessionProvider() );

            IssuesProvider.LocalizedStrings.Culture   = ODMAManagedArx.LocalizedStrings.Culture;
            IssuesPresentation.LocalizedStrings.Culture = ODMAManagedArx.LocalizedStrings.Culture;

            CommandsObserver.InitCommandsObserver();

            CreatePalette();
        }

        /// <summary>
        /// Create the Issues Resolution and Submission palette
        /// </summary>
        private void CreatePalette()
        {
            if (null != _palette)
                return;
            // WPF controls need an Application object; when the host has none, one is created that
            // shuts down only when told to, so closing a WPF window does not end it.
            if (System.Windows.Application.Current == null)
            {
                System.Windows.Application app = new System.Windows.Application();
                app.ShutdownMode = System.Windows.ShutdownMode.OnExplicitShutdown;
            }

            _irsControl = new IssuesListCtrl();
            _irsControl.IssuesListViewModel = new IssuesListViewModel()
            {
                SelectFileProvider = new DmsSelectFileProvider(),
                ImageProvider = new AcadImageProvider(),
                IssuesWorkflowDescription = ODMAManagedArx.LocalizedStrings.IssuesWorkflowDescription
             };
            // The list starts with no project until UpdateIssuesList binds one.
            _irsControl.IssuesListViewModel.Project = null;

            ElementHost elem = new ElementHost { AutoSize = true, Dock = System.Windows.Forms.DockStyle.Fill, Child = _irsControl };
            // The fixed GUID identifies this palette set to the host.
            _palette = new PaletteSet("_irspalette", new Guid("ABCEF168-37A8-4ef5-AA0D-90FC2F6E70B1"));
            _palette.Style |= PaletteSetStyles.UsePaletteNameAsTitleForSingle;
            _palette.MinimumSize = new Size(300, 300);
            _palette.DockEnabled = (DockSides)(DockSides.Top | DockSides.Bottom);
            _palette.Icon = Icon.FromHandle(ODMAManagedArx.Resources.issues_largeicon.GetHicon());
            _palette.Add(ODMAManagedArx.LocalizedStrings.IssuesPaletteName, elem);
        }

        /// <summary>
        /// Refresh the issues list
        /// It is executed when the palette is opened or when the connected project changes
        /// </summary>
        public void UpdateIssuesList()
        {
            // A hidden palette keeps its current project; the next time it is opened it is
            // refreshed.
            if (!_palette.Visible)
                return;

            if (!String.IsNullOrEmpty(ConnectClient.Instance.CurrentUserName) &&
                 !String.IsNullOrEmpty(_connectedProjectId))
            {
                // A new project object is built on every refresh, even when the id has not
                // changed.
                _irsControl.IssuesListViewModel.Project = new IssuesProvider.IrsModel.IrsProject(_connectedProjectId);
            }
            else
            {
                _irsControl.IssuesListViewModel.Project = null;
            }
        }

        /// <summary>
        /// Open/close the issue resolution and submission palette
        /// </summary>
        [CommandMethod("irs")]
        static public void IRS()
        {
            Issues.Instance.Initialize();
            // Visibility is toggled before the refresh, so opening the palette loads the list and
            // closing it skips the load.
            _palette.Visible = !_palette.Visible;
            Issues.Instance.UpdateIssuesList();
        }

        /// <summary>
        /// Set the connected project Id
        /// When the project Id change the issues list will be updated
        /// </summary>
        /// <param name="connectedProjectId">the new connected project Id</param>
        public void SetConnectedProject(string connectedProjectId)
        {
            Issues.Instance.Initialize();
            // Ids are compared ignoring case, so an id that differs only in letter case is neither
            // stored nor refreshed; the argument must not be null.
            if (connectedProjectId.ToLower().Equals(_connectedProjectId.ToLower()))
                return;

            _connectedProjectId = connectedProjectId;
            Issues.Instance.UpdateIssuesList();
        }
    }
}
