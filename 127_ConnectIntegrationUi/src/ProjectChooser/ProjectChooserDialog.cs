using Bentley.Recommendation.API.V1;
using ConnectIntegration.Ui.Resources;
using System;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;

using Logging = ConnectIntegration.Ui.Utils.Logging;
using Environment = ConnectIntegration.Ui.Utils.Environment;

namespace ConnectIntegration.Ui.ProjectChooser
    {
    /// <summary>
    /// View model that supports showing a dialog that allows the user to choose a CONNECTION project from the recommendation service/client.
    /// </summary>
    class ProjectChooserDialog
        {
    #region [Public] event Public

        /// <summary>
        /// Event raised when the user has completed the dialog with a successful recommendation selection.
        /// </summary>
        public event EventHandler<ProjectInfo?> OnEndWorkflow;

        #endregion
    #region [Public] Constructors .ctor

        /// <summary>
        /// Initializes a new instance of the <see cref="ProjectChooserDialog"/> class.
        /// </summary>
        /// <param name="uiDispatcher">The UI dispatcher to which to marshal operations not done on the UI thread.</param>
        public ProjectChooserDialog (IntPtr parentWindowHandle, Dispatcher uiDispatcher, int gprProductId)
            {
            if (null == uiDispatcher) // note: never expect null as we got from a UI thread
                {
                Logging.LogError (Logging.GetMyNameSpace (this), "Invalid parameter 'uiDispatcher' passed to function.");
                throw (new ArgumentNullException ("uiDispatcher"));
                }

            // Note: .ctor called on UI thread, but the crucial operation with this instance (BeginRun) will be performed on a non-UI thread.

            m_parentWindowHandle = parentWindowHandle;
            m_uiDispatcher = uiDispatcher;
            m_gprProductId = gprProductId;
            }


        #endregion
    #region [Public] Methods Public

        /// <summary>
        /// Display the project chooser dialog to allow the user to select the appropriate CONNECTION project to
        /// associate with the ProjectWise folder.
        /// The OnEndWorkflow event is raised to indicate success and completion of the dialog,
        /// with null meaning no project was chosen by the user.
        /// </summary>
        public void BeginRun (Guid? initialProjectId)
            {
            if (s_running)
                return;

            s_running = true;
            string chooserCulture = Thread.CurrentThread.CurrentUICulture.ToString ();

            if (chooserCulture.Equals ("ru") && Environment.IsMartianLanguagePackInstalled)
                chooserCulture = "mr";

            Task.Run (() =>
                {
                try
                    {
                    Service.Behavior behavior = new Service.Behavior { AutoStartConnectClient = false, PromptForLogin = false }; // Ensure client not auto-started.
                    ProjectInfo chosenProject;

                    //
                    // API that runs UI that still provides info when successful. When cancelled from UI, this call returns normally, but there is no project info.
                    //
                    chosenProject = Service.RunProjectChooser (m_gprProductId, initialProjectId ?? Guid.Empty, m_parentWindowHandle, chooserCulture, UiStrings.CI_UI_PROJECTCHOOSER_TITLE, null, behavior);

                   if (Guid.Empty == chosenProject.ID)
                        {
                        EndWorkflow (null);
                        return;
                        }

                    EndWorkflow (chosenProject);
                    }
                catch (ClientNotRunningException)
                    {
                    // Not running in current user session => not logged in or cannot connect to service.
                    EndWorkflowWithInformation (UiStrings.CI_UI_PROJECTCHOOSER_ERR_SIGNIN_REQUIRED);
                    }
                catch (NotLoggedInException)
                    {
                    // If the client doesn't get to the login process then we are not logged in. 
                    EndWorkflowWithInformation (UiStrings.CI_UI_PROJECTCHOOSER_ERR_SIGNIN_REQUIRED);
                    }
                catch (ClientNotInstalledException)
                    {
                    Logging.LogError (Logging.GetMyNameSpace (this), "Project choosing failed. CONNECTION client is not installed.");
                    EndWorkflowWithError (UiStrings.CI_UI_PROJECTCHOOSER_ERR_NOTINSTALLED);
                    }
                catch (ServiceNotResponsiveException)
                    {
                    Logging.LogError (Logging.GetMyNameSpace (this), "Project choosing failed. Recommendation service is not responsive.");
                    EndWorkflowWithError (UiStrings.CI_UI_PROJECTCHOOSER_ERR_NOTRESPONSIVE);
                    }
                catch (Exception e)
                    {
                    Logging.LogError(Logging.GetMyNameSpace(this), "Project choosing failed.\nException: {0}", e);
                    EndWorkflowWithError(e.Message);
                    }
            });
            }

        #endregion
        #region [Private] Methods Private

        private void EndWorkflowWithError (string message)
            {
            BeginUiInvoke (() =>
                {
                MessageBox.Show (message, UiStrings.CI_UI_PROJECTCHOOSER_MSG_TITLE, MessageBoxButton.OK, MessageBoxImage.Error);
                EndWorkflow (null);
                });
            }

        private void EndWorkflowWithInformation(string message)
            {
            BeginUiInvoke(() =>
                {
                MessageBox.Show(message, UiStrings.CI_UI_PROJECTCHOOSER_MSG_TITLE, MessageBoxButton.OK, MessageBoxImage.Information);
                EndWorkflow(null);
                });
            }
        
        private void EndWorkflow (ProjectInfo? chosenProject)
            {
            BeginUiInvoke (() =>
                {
                s_running = false;
                Utils.EventHandlerRaiser.Raise (OnEndWorkflow, this, chosenProject);
                });
            }

        private void BeginUiInvoke (Action action)
            {
            if (null == action) // note: never expect null use in .ctor
                {
                Logging.LogError (Logging.GetMyNameSpace (this), "Invalid parameter 'action' passed to function.");
                throw (new ArgumentNullException ("action"));
                }

            if (m_uiDispatcher.CheckAccess ())
                action ();
            else
                m_uiDispatcher.BeginInvoke (action);
            }

        #endregion
    #region [Private] Fields Private

        private IntPtr m_parentWindowHandle;
        private Dispatcher m_uiDispatcher;
        private int m_gprProductId;
        private static bool s_running = false;
        #endregion
        }
    }
