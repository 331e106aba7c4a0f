using System;
using System.Threading.Tasks;
using System.Windows;

using Bentley.Recommendation.API.V1;
using ConnectProjectsIntegration.Ui.Resources;

namespace ConnectProjectsIntegration.Ui.ProjectChooser
    {
    /// <summary>
    /// A dialog for choosing a CONNECT project.
    /// </summary>
    internal class ProjectChooserDialog
        {
        #region Private fields

        private IntPtr m_ownerWindowHandle;
        private System.Windows.Threading.Dispatcher m_uiDispatcher;
        private int m_gprProductId;
        private bool m_projectAssociationLicensed;

        #endregion //Private fields

        #region Constructor

        /// <summary>
        /// Initializes new instance of the <see cref="ProjectChooserDialog"/> class.
        /// </summary>
        /// <param name="ownerWindowHandle">The owner window handle.</param>
        /// <param name="uiDispatcher">A dispatcher for UI thread.</param>
        /// <param name="gprProductId">Identifier for the product to be passed to the CONNECT client.</param>
        /// <param name="projectAssociationLicensed">If <c>true</c> project association activity is licensed.</param>
        public ProjectChooserDialog (IntPtr ownerWindowHandle, System.Windows.Threading.Dispatcher uiDispatcher, int gprProductId, bool projectAssociationLicensed)
            {
            if (uiDispatcher == null)
                {
                Ui.Utils.Logging.LogError (Ui.Utils.Logging.GetMyNameSpace (this), "Invalid parameter 'uiDispatcher' passed to function.");
                throw new ArgumentNullException ("uiDispatcher");
                }

            this.m_ownerWindowHandle = ownerWindowHandle;
            this.m_uiDispatcher = uiDispatcher;
            this.m_gprProductId = gprProductId;
            this.m_projectAssociationLicensed = projectAssociationLicensed;
            }

        #endregion //Constructor

        #region Static members

        private static bool s_showing = false;

        #endregion //Static members

        /// <summary>
        /// Instantiates and launches the CONNECT project associate workflow for the current active document.
        /// </summary>
        /// <param name="initialProjectId">Project ID to be pre-selected when the dialog opens. Set <c>null</c> to pre-select
        /// last-chosen project.</param>
        public void BeginShowDialog (Guid? initialProjectId)
            {
            if (s_showing)
                return;
            s_showing = true;

            if (!this.m_projectAssociationLicensed)
                {
                // Show a warning that the Activity is not licensed and that CONNECT projects association may be lost.
                LicenseWarningView dialog = new LicenseWarningView ();
                LicenseWarningViewModel vm = new LicenseWarningViewModel ();
                dialog.DataContext = vm;

                bool proceed = Utils.Win32Interop.ShowDialog (dialog, this.m_ownerWindowHandle) ?? false;
                if (!proceed)
                    {
                    s_showing = false;
                    return;
                    }
                }

            string chooserCulture = System.Threading.Thread.CurrentThread.CurrentUICulture.ToString ();
            if (chooserCulture.Equals ("ru") && Utils.Environment.IsMartianLanguagePackInstalled)
                chooserCulture = "mr";
            
            Task.Run (
                () =>
                    {
                    try
                        {
                        // Query Recommendation to show the Project Chooser
                        Bentley.Recommendation.API.V1.Service.Behavior behavior = new Bentley.Recommendation.API.V1.Service.Behavior ();
                        behavior.AutoStartConnectClient = false;
                        behavior.PromptForLogin = false;

                        ProjectInfo chosenProject = Bentley.Recommendation.API.V1.Service.RunProjectChooser (this.m_gprProductId,
                                                                                                             (initialProjectId != null) ? initialProjectId.Value : Guid.Empty,
                                                                                                             this.m_ownerWindowHandle,
                                                                                                             chooserCulture,
                                                                                                             UiStrings.CPI_UI_PROJECTCHOOSER_TITLE,
                                                                                                             null,
                                                                                                             behavior);

                        if (Guid.Empty == chosenProject.ID)
                            {
                            // User cancelled the project chooser.
                            this.EndWorkflow (chosenProject: null);
                            return;
                            }

                        this.EndWorkflow (chosenProject);
                        }
                    catch (ClientNotRunningException)          { this.EndWorkflowWithInformation (UiStrings.CPI_UI_PROJECTCHOOSER_ERR_SIGNIN_REQUIRED); }
                    catch (NotLoggedInException)               { this.EndWorkflowWithInformation (UiStrings.CPI_UI_PROJECTCHOOSER_ERR_SIGNIN_REQUIRED); }
                    catch (ClientNotInstalledException)
                        {
                        Utils.Logging.LogError (Utils.Logging.GetMyNameSpace (this), "Project choosing failed. CONNECTION client is not installed.");
                        this.EndWorkflowWithError (UiStrings.CPI_UI_PROJECTCHOOSER_ERR_NOTINSTALLED);
                        }
                    catch (ServiceNotResponsiveException)
                        {
                        Utils.Logging.LogError (Utils.Logging.GetMyNameSpace (this), "Project choosing failed. Recommendation service is not responsive.");
                        this.EndWorkflowWithError (UiStrings.CPI_UI_PROJECTCHOOSER_ERR_NOTRESPONSIVE);
                        }
                    catch (Exception ex)
                        {
                        Utils.Logging.LogError (Utils.Logging.GetMyNameSpace (this), "Project choosing failed.\nException: {0}", ex);
                        this.EndWorkflowWithError (ex.Message);
                        }
                    });
            }

        /// <summary>
        /// Raised when the workflow has finished; carries the chosen CONNECT Project, or <c>null</c> if none was chosen.
        /// </summary>
        public event EventHandler<ProjectInfo?> OnEndWorkflow;

        /// <summary>
        /// Ends workflow and shows error message box.
        /// </summary>
        /// <param name="message">The message.</param>
        private void EndWorkflowWithError (string message)
            {
            this.BeginUiInvoke (
                () =>
                    {
                    System.Windows.MessageBox.Show (message, UiStrings.CPI_UI_PROJECTCHOOSER_MSG_TITLE, MessageBoxButton.OK, MessageBoxImage.Error);
                    this.EndWorkflow (chosenProject: null);
                    });
            }

        /// <summary>
        /// Ends workflow and shows information message box.
        /// </summary>
        /// <param name="message">The message.</param>
        private void EndWorkflowWithInformation (string message)
            {
            this.BeginUiInvoke (
                () =>
                    {
                    System.Windows.MessageBox.Show (message, UiStrings.CPI_UI_PROJECTCHOOSER_MSG_TITLE, MessageBoxButton.OK, MessageBoxImage.Information);
                    this.EndWorkflow (chosenProject: null);
                    });
            }

        /// <summary>
        /// Ends workflow - raises event informing consumers that the dialog has finished its work.
        /// </summary>
        /// <param name="chosenProject">The chosen CONNECT Project.</param>
        private void EndWorkflow (ProjectInfo? chosenProject)
            {
            this.BeginUiInvoke (
                () =>
                    {
                    s_showing = false;

                    // Raise event to indicate that the workflow is completed.
                    Utils.EventHandlerRaiser.Raise (this.OnEndWorkflow, this, chosenProject);
                    });
            }

        /// <summary>
        /// Begins the UI invoke.
        /// </summary>
        /// <param name="action">The action.</param>
        private void BeginUiInvoke (Action action)
            {
            if (action == null)
                {
                Ui.Utils.Logging.LogError (Ui.Utils.Logging.GetMyNameSpace (this), "Invalid parameter 'action' passed to function.");
                throw new ArgumentNullException ("action");
                }

            if (this.m_uiDispatcher.CheckAccess ())
                action.Invoke ();
            else
                this.m_uiDispatcher.BeginInvoke (action);
            }
        }
    }
