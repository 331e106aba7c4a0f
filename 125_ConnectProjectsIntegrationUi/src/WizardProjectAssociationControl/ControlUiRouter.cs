/*
 * Shows the wizard's association control in the given root control and opens the project chooser
 * when asked. The control's view model reads the shared IAssociationChoice. The chooser writes its
 * result back into that same object, and the view model picks the change up through
 * PropertyChanged. The current choice's id is handed to BeginShowDialog.
 */
using System;
using System.Windows.Controls;

using Bentley.Recommendation.API.V1;
using ConnectProjectsIntegration.Ui.ProjectChooser;
using ConnectProjectsIntegration.Ui.Utils;

namespace ConnectProjectsIntegration.Ui.WizardProjectAssociationControl
{
	internal class ControlUiRouter : UiRouterBase
	{
		private IntPtr m_ownerWindowHandle;
        private IAssociationChoice m_associationChoice;
		private int m_gprProductId;
		private bool m_projectAssociationLicensed;

		public ControlUiRouter(IntPtr ownerWindowHandle, ContentControl rootControl, int gprProductId, bool projectAssociationLicensed, IAssociationChoice associationChoice)
			: base(rootControl)
		{
			if(associationChoice == null)
			{
				Logging.LogError(Logging.GetMyNameSpace(this, ".ctor"), "Invalid parameter 'associationChoice' passed to function.");
				throw new ArgumentNullException("associationChoice");
			}

			m_ownerWindowHandle = ownerWindowHandle;
			m_gprProductId = gprProductId;
			m_projectAssociationLicensed = projectAssociationLicensed;
			m_associationChoice = associationChoice;
		}

		public void ShowInitialView()
		{
			ShowConnectAssociationControl();
		}

		#region Single association scenario methods

		private void ShowConnectAssociationControl()
		{
			AssociationControlView connectAssociationControlView = new AssociationControlView();
			AssociationControlViewModel viewModel = new AssociationControlViewModel(RootControl.Dispatcher, m_associationChoice);
			// Registered so that disposing the router also unsubscribes the view model from the
			// choice.
			this.Disposables.Add(viewModel);
			viewModel.OnChooseProject += delegate(object sender, EventArgs eventArgs)
			{
				ShowProjectChooserDialog();
			};
			
			connectAssociationControlView.DataContext = viewModel;
			RootControl.Content = connectAssociationControlView;
		}

		private void ShowProjectChooserDialog()
		{
			ProjectChooserDialog projectChooser = new ProjectChooserDialog(m_ownerWindowHandle, RootControl.Dispatcher, m_gprProductId, m_projectAssociationLicensed);
			projectChooser.OnEndWorkflow += delegate(object sender, ProjectInfo? chosenProject)
			{
				// A null result keeps the existing choice. Clearing happens only through the
				// control's clear command.
				if (chosenProject != null)
                {
					m_associationChoice.ChosenProject = chosenProject.Value;
                }
			};
			// Turns the optional ProjectInfo into its optional ID, which stays null when nothing
			// is chosen yet.
			Guid? chosenProjectId = null;
			if (m_associationChoice.ChosenProject != null)
			{
				chosenProjectId = m_associationChoice.ChosenProject.Value.ID;
			}
			projectChooser.BeginShowDialog(chosenProjectId);
		}

		#endregion
	}
}
