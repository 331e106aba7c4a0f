/*
 * Runs the CONNECTION client's project picker on a worker thread and reports the outcome back on
 * the UI dispatcher. BeginShowDialog checks that the client runs and a user session is active. It
 * then lets the user select a project, starting from an optional id, and fetches the chosen one.
 * The worker finishes through EndWorkflow, directly or after a message box, which clears a static
 * busy flag and raises OnEndWorkflow with the project or null. While the flag is set, further
 * calls are turned away.
 */
using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;

using Bentley.Connect.Client.API.V1;
using Bentley.Connect.Client.API.V1.Interface;
using Bentley.ProjectWise.ConnectIntegration.Properties;
using Bentley.ProjectWise.ConnectIntegration.Resources;
using Bentley.ProjectWise.Logging.Managed;

namespace Bentley.ProjectWise.ConnectIntegration.ProjectChooser
{
    /// <summary>
    /// A dialog for choosing a CONNECT project: the CONNECTION client's project picker.
    /// </summary>
    internal class ProjectChooserDialog
    {
        /// <summary>
        /// Static, so shared by all instances. It is set before the worker starts and cleared only
        /// in EndWorkflow on the UI dispatcher; a call made while it is set returns at once and
        /// raises no event.
        /// </summary>
        private static bool s_showing = false;

        private nint m_ownerWindowHandle;
        private Dispatcher m_uiDispatcher;
        private IPwProperties m_pwProperties;

        /// <summary>
        /// A null uiDispatcher is logged and rejected because results are delivered through it;
        /// pwProperties is stored as given.
        /// </summary>
        public ProjectChooserDialog(nint ownerWindowHandle, Dispatcher uiDispatcher, IPwProperties pwProperties)
        {
            if (uiDispatcher == null)
            {
                Log.Error(SourceConfig.LoggingCategory, this, "Invalid parameter 'uiDispatcher' passed to function.");
                throw new ArgumentNullException("uiDispatcher");
            }
            m_ownerWindowHandle = ownerWindowHandle;
            m_uiDispatcher = uiDispatcher;
            m_pwProperties = pwProperties;
        }

        /// <summary>
        /// Raised when the workflow has finished; carries the chosen CONNECT project, or <c>null</c> if none was chosen.
        /// </summary>
        public event EventHandler<IProjectInfo> OnEndWorkflow;

        /// <summary>
        /// Shows the project picker (off the UI thread) and raises OnEndWorkflow with the result on the UI thread.
        /// </summary>
        /// <param name="initialProjectId">Project to pre-select; <c>null</c> for none.</param>
        public void BeginShowDialog(Guid? initialProjectId)
        {
            if (s_showing)
                return;
            s_showing = true;

            // The picker and the client calls run on a thread-pool thread, and BeginShowDialog
            // returns before any of them.
            Task.Run(() =>
            {
                try
                {
                    // The API object is disposed when the block ends, including after the early
                    // returns.
                    using (var api = new ConnectClientAPI())
                    {
                        // Without a running client and an active user session the picker is not
                        // shown; the user gets a sign-in message and the workflow ends with null.
                        if (!api.IsRunning() || !api.IsUserSessionActive())
                        {
                            EndWorkflowWithMessage(UiStrings.PROJECTCHOOSER_ERR_SIGNIN_REQUIRED, MessageBoxImage.Information);
                            return;
                        }

                        // projectId goes in by ref as the pre-selection (null for none) and comes
                        // back holding the chosen id.
                        string projectId = initialProjectId.HasValue ? initialProjectId.Value.ToString() : null;
                        string projectName = null;
                        if (!api.SelectProject(UiStrings.PROJECTCHOOSER_TITLE, ref projectId, ref projectName))
                        {
                            // User cancelled the project chooser.
                            EndWorkflow(null);
                            return;
                        }

                        // The id returned through projectId is looked up to get the full project
                        // info.
                        EndWorkflow(api.GetProject(projectId));
                    }
                }
                catch (Exception ex)
                {
                    // A failure in the block is logged and shown as an error message, and the
                    // workflow still ends with null, so s_showing is cleared.
                    Log.Error(SourceConfig.LoggingCategory, this, "Project choosing failed.\nException: " + ex);
                    EndWorkflowWithMessage(ex.Message, MessageBoxImage.Error);
                }
            });
        }

        /// <summary>
        /// Shows the box on the UI dispatcher. Because MessageBox.Show blocks, EndWorkflow runs
        /// only after the user closes it.
        /// </summary>
        private void EndWorkflowWithMessage(string message, MessageBoxImage image)
        {
            BeginUiInvoke(() =>
            {
                MessageBox.Show(message, UiStrings.PROJECTCHOOSER_MSG_TITLE, MessageBoxButton.OK, image);
                EndWorkflow(null);
            });
        }

        private void EndWorkflow(IProjectInfo chosenProject)
        {
            BeginUiInvoke(() =>
            {
                // Cleared before raising, so a handler may start a new picker.
                s_showing = false;
                Utils.EventHandlerRaiser.Raise(OnEndWorkflow, this, chosenProject);
            });
        }

        /// <summary>
        /// Runs the action at once when already on the dispatcher's thread, else queues it without
        /// waiting.
        /// </summary>
        private void BeginUiInvoke(Action action)
        {
            if (m_uiDispatcher.CheckAccess())
                action();
            else
                m_uiDispatcher.BeginInvoke(action);
        }
    }
}
