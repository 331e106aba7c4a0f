/*
 * Drives the project association UI inside a root control. It shows the association view, and when
 * that view asks for a project it opens a project chooser dialog preselected with the current
 * choice. A project returned by the dialog is written to the shared association choice, which the
 * view model observes in order to refresh itself. The view model is registered in Disposables, so
 * disposing the router detaches it from the choice.
 */
using Bentley.Connect.Client.API.V1.Interface;
using Bentley.ProjectWise.ConnectIntegration.ProjectChooser;
using Bentley.ProjectWise.Logging.Managed;
using System;
using System.Windows.Controls;

namespace Bentley.ProjectWise.ConnectIntegration.WizardProjectAssociationControl
{
    /// <summary>
    /// Control router.
    /// </summary>
    internal class ControlUiRouter : UiRouterBase
    {
        // +===============+===============+===============+===============+===============+=======
        #region Construction and Disposal

        public ControlUiRouter(nint ownerWindowHandle, ContentControl rootControl, IPwProperties pwProperties, IAssociationChoice associationChoice) : base(rootControl)
        {
            // pwProperties is stored without a null check and passed on to each chooser dialog.
            if(associationChoice == null)
            {
                Log.Error<ControlUiRouter>(@"pwise.aawindms.ConnectIntegration.Ui", this, @"Invalid parameter 'associationChoice' passed to function.");
                throw new ArgumentNullException(@"associationChoice");
            }
            m_ownerWindowHandle = ownerWindowHandle;
            m_pwProperties = pwProperties;
            m_associationChoice = associationChoice;
        }

        #endregion
        // +===============+===============+===============+===============+===============+=======

        // +===============+===============+===============+===============+===============+=======
        #region Public

        /// <summary>
        /// Displays the initial (opening) view.
        /// </summary>
        public void ShowInitialView()
        {
            ShowConnectAssociationControl();
        }
        #endregion
        // +===============+===============+===============+===============+===============+=======

        // +===============+===============+===============+===============+===============+=======
        #region Private
        private void ShowConnectAssociationControl()
        {
            var connectAssociationControlView = new AssociationControlView();

            var connectAssociationControlViewModel = new AssociationControlViewModel(RootControl.Dispatcher, m_associationChoice);
            // Each call adds another view model to the set, and all of them are disposed along
            // with the router.
            this.Disposables.Add(connectAssociationControlViewModel);
            connectAssociationControlViewModel.OnChooseProject += (object sender, EventArgs eventArgs) =>
            {
                // Each request opens a new chooser dialog that uses this router's owner window,
                // dispatcher and choice.
                ShowProjectChooserDialog();
            };

            connectAssociationControlView.DataContext = connectAssociationControlViewModel;

            RootControl.Content = connectAssociationControlView;
        }

        private void ShowProjectChooserDialog()
        {
            var projectChooser = new ProjectChooserDialog(m_ownerWindowHandle, RootControl.Dispatcher, m_pwProperties);
            projectChooser.OnEndWorkflow += (object sender, IProjectInfo chosenProject) =>
            {
                // A null result leaves the current choice unchanged. A non-null one replaces it,
                // and the view model then refreshes through PropertyChanged.
                if (chosenProject != null)
                {
                    m_associationChoice.ChosenProject = chosenProject;
                }
            };

            // Stays null when nothing is chosen or when the Id is empty or not a valid GUID. For
            // example, an Id of "abc" gives no preselection.
            Guid? projectId = null;
            if(m_associationChoice.ChosenProject != null)
            {
                if (!string.IsNullOrEmpty(m_associationChoice.ChosenProject.Id) && Guid.TryParse(m_associationChoice.ChosenProject.Id, out var id))
                    projectId = id;
            }

            projectChooser.BeginShowDialog(projectId);
        }
        
        #endregion
        // +===============+===============+===============+===============+===============+=======

        // +===============+===============+===============+===============+===============+=======
        #region Data

        private nint m_ownerWindowHandle;
        private IAssociationChoice m_associationChoice;
        private IPwProperties m_pwProperties;
        #endregion
        // +===============+===============+===============+===============+===============+=======
    }
}
