/*
 * Switches the root ContentControl between three views: the project homepage (portal) view, a
 * no-login view and an error view. ShowInitialView builds the portal view and its view model once
 * and wires their events. LoadPortal then shows that view and starts a load. If the portal view
 * model reports a lost connection, the no-login view replaces it. When login becomes available
 * again, the portal view returns and reloads the last project. Any error event, from either view
 * model, puts an error view in the root control, and only a later LoadPortal brings the portal
 * view back.
 */
using System;

using System.Windows.Controls;
using System.Windows.Threading;

namespace ConnectProjectsIntegration.Ui.ProjectPreviewPane
    {
    /// <summary>
    /// A class responsible for navigating between the various UI views.
    /// </summary>
    internal class PreviewPaneUiRouter : UiRouterBase
        {
        #region Fields

        private ProjectHomepageView m_portalView;
        private ProjectHomepageViewModel m_portalViewModel;

        #endregion //Fields

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="PreviewPaneUiRouter"/> class.
        /// </summary>
        /// <param name="rootControl">The root control.</param>
        public PreviewPaneUiRouter (ContentControl rootControl)
            : base (rootControl) 
            {
            }

        #endregion //Constructor

        /// <summary>
        /// Shows the initial UI view.
        /// </summary>
        public void ShowInitialView ()
            {
            // The portal view and its view model are created once and reused afterwards;
            // LoadPortal and ShowPortalView dereference these fields, so this method has to run
            // before either of them.
            this.m_portalView = new ProjectHomepageView ();

            this.m_portalViewModel = new ProjectHomepageViewModel (this.RootControl.Dispatcher);
            // A lost connection hands the root control to the no-login view, and the callback
            // passed along returns to the portal view with a reload once login is available.
            this.m_portalViewModel.OnConnectionLost += 
                (sender, eventArgs) => 
                    {
                    this.ShowNoLoginView (
                        () =>
                            {
                            this.ShowPortalView ();
                            });
                    };
            this.m_portalViewModel.OnError += (sender, errorEventArgs) => this.ShowError (errorEventArgs);

            this.m_portalView.DataContext = this.m_portalViewModel;
            }

        /// <summary>
        /// Shows the no login view.
        /// </summary>
        private void ShowNoLoginView (Action onLoginAvailableAction)
            {
            ProjectPropertiesPage.NoLoginView view = new ProjectPropertiesPage.NoLoginView ();
            CommonControls.NoLoginViewModel viewModel = new Ui.CommonControls.NoLoginViewModel (this.RootControl.Dispatcher);
            
            // The no-login view model is kept in Disposables and passed to DisposeOf after its
            // login-available or error event has run its handler.
            this.Disposables.Add (viewModel);
            viewModel.OnLoginAvailable += 
                (sender, eventArgs) => 
                    {
                    onLoginAvailableAction ();
                    this.DisposeOf (viewModel);
                    }; 

            viewModel.OnError += 
                (sender, errorEventArgs) =>
                    {
                    this.ShowError (errorEventArgs);
                    this.DisposeOf (viewModel);
                    };
            
            view.DataContext = viewModel;

            this.RootControl.Content = view;
            }

        private void ShowPortalView ()
            {
            // Returning early when the portal view is already shown also skips the reload below.
            if (this.RootControl.Content == this.m_portalView)
                return;

            this.RootControl.Content = this.m_portalView;

            this.m_portalViewModel.ReloadPortal ();
            }

        /// <summary>
        /// Same content switch as ShowPortalView but without a reload, because LoadPortal starts
        /// its own load right after calling this.
        /// </summary>
        private void InitPortalView ()
            {
            if (this.RootControl.Content == this.m_portalView)
                return;

            this.RootControl.Content = this.m_portalView;
            }

        /// <summary>
        /// Loads the Portal for the given project.
        /// </summary>
        /// <param name="connectProjectId">The Project identifier.</param>
        public void LoadPortal (Guid? connectProjectId)
            {
            this.InitPortalView ();
            this.m_portalViewModel.LoadPortal (connectProjectId);
            }

        /// <summary>
        /// Shows the error.
        /// </summary>
        /// <param name="errorEventArgs">The <see cref="ErrorEventArgs"/> instance containing the event data.</param>
        private void ShowError (ErrorEventArgs errorEventArgs)
            {
            ErrorView view = new ErrorView ();
            CommonControls.ErrorViewModel viewModel = new CommonControls.ErrorViewModel (errorEventArgs);

            view.DataContext = viewModel;

            this.RootControl.Content = view;
            }
        }
    }
