/*
 * Decides which view fills the property page's root control for a single project association,
 * replacing RootControl.Content as events arrive. It starts from the model's ConnectProjectId: no
 * id shows the no-association view, and an id shows the details view. Choosing or changing a
 * project goes through ProjectChooserDialog and writes the chosen id back to the
 * IBentleyConnectAssociate model. Removing the association sets the id to null. A lost connection
 * shows the login view, which rebuilds the details view once login is available. Errors replace
 * the page with an error view that still offers change and remove.
 */
using System;
using System.Windows.Controls;

using Bentley.Recommendation.API.V1;
using ConnectProjectsIntegration.Ui.CommonControls;
using ConnectProjectsIntegration.Ui.ProjectChooser;
using ConnectProjectsIntegration.Ui.Utils;

namespace ConnectProjectsIntegration.Ui.ProjectPropertiesPage
{
	internal class PageUiRouter : UiRouterBase
	{
		private IntPtr m_ownerWindowHandle;
		private IBentleyConnectAssociate m_connectAssociateModel;
		private int m_gprProductId;
		/// <summary>
		/// Passed through to the no-association, details and error view models.
		/// </summary>
		private bool m_allowModification;
		private bool m_projectAssociationLicensed;

		public PageUiRouter(IntPtr ownerWindowHandle, ContentControl rootControl, int gprProductId, bool projectAssociationLicensed, IBentleyConnectAssociate connectAssociateModel, bool allowModification)
			: base(rootControl)
		{
			if(connectAssociateModel == null)
			{
				Logging.LogError(Logging.GetMyNameSpace(this, ".ctor"), "Invalid parameter 'connectAssociateModel' passed to function.");
				throw new ArgumentNullException("connectAssociateModel");
			}

			m_ownerWindowHandle = ownerWindowHandle;
			m_gprProductId = gprProductId;
			m_projectAssociationLicensed = projectAssociationLicensed;
			m_connectAssociateModel = connectAssociateModel;
			m_allowModification = allowModification;
		}

		public void ShowInitialView()
		{
			if (m_connectAssociateModel.ConnectProjectId == null)
			{
				ShowNoAssociationView();
				return;
			}

			ShowAssociationDetailsView(new ConnectProjectInfo(m_connectAssociateModel.ConnectProjectId.Value));
		}

		#region Single association scenario methods

		private void ShowNoLoginView(Action onLoginAvailableAction)
		{
			NoLoginView noLoginView = new NoLoginView();
			NoLoginViewModel viewModel = new NoLoginViewModel(RootControl.Dispatcher);
			// Added to Disposables so that disposing the router disposes it. Each handler below
			// also passes it to DisposeOf after acting.
			this.Disposables.Add(viewModel);

			viewModel.OnLoginAvailable += delegate(object sender, EventArgs eventArgs)
			{
				// The callback shows the next view before this view model is passed to DisposeOf.
				onLoginAvailableAction();
				DisposeOf(viewModel);
			};
			viewModel.OnError += delegate(object sender, ErrorEventArgs errorEventArgs)
			{
				ShowError(errorEventArgs);
				DisposeOf(viewModel);
			};
			
			noLoginView.DataContext = viewModel;
			RootControl.Content = noLoginView;
		}

		private void ShowNoAssociationView()
		{
			NoAssociationView noAssociationView = new NoAssociationView();
			NoAssociationViewModel viewModel = new NoAssociationViewModel(m_allowModification);
			viewModel.OnCreateAssociation += delegate(object sender, EventArgs eventArgs)
			{
				ShowProjectChooserDialog();
			};
			
			noAssociationView.DataContext = viewModel;
			RootControl.Content = noAssociationView;
		}

		private void ShowAssociationDetailsView(ConnectProjectInfo connectProject)
		{
			AssociationDetailsView associationDetailsView = new AssociationDetailsView();
			AssociationDetailsViewModel viewModel = new AssociationDetailsViewModel(RootControl.Dispatcher, connectProject, m_allowModification);
			viewModel.AssociationButtonContext.OnAssociationChange += delegate(object sender, EventArgs eventArgs)
			{
				ShowProjectChooserDialog();
			};
			viewModel.AssociationButtonContext.OnAssociationRemove += delegate(object sender, EventArgs eventArgs)
			{
				// Only the model's id is changed here. Committing or reverting is left to whoever
				// calls the model's CommitChanges or RevertChanges.
				m_connectAssociateModel.ConnectProjectId = new Guid?();
				ShowNoAssociationView();
			};
			viewModel.OnError += delegate(object sender, ErrorEventArgs errorEventArgs)
			{
				ShowError(errorEventArgs);
			};
			viewModel.OnConnectionLost += delegate(object sender, EventArgs eventArgs)
			{
				ShowNoLoginView(
					delegate()
					{
						// A new view model is built, so its load statuses start fresh and loading
						// is retried.
						ShowAssociationDetailsView(connectProject);
					});
			};

			associationDetailsView.DataContext = viewModel;
			RootControl.Content = associationDetailsView;
		}

		private void ShowProjectChooserDialog()
		{
			ProjectChooserDialog projectChooser = new ProjectChooserDialog(m_ownerWindowHandle, RootControl.Dispatcher, m_gprProductId, m_projectAssociationLicensed);
			projectChooser.OnEndWorkflow += delegate(object sender, ProjectInfo? chosenProject)
			{
				// A null result leaves the model and the current view unchanged.
				if (chosenProject != null)
				{
					m_connectAssociateModel.ConnectProjectId = chosenProject.Value.ID;
					ShowAssociationDetailsView(new ConnectProjectInfo(chosenProject.Value));
				}
			};
			// The current id, which may be null, is handed to the dialog.
			projectChooser.BeginShowDialog(m_connectAssociateModel.ConnectProjectId);
		}

		private void ShowError(ErrorEventArgs errorEventArgs)
		{
			ErrorView errorView = new ErrorView();
			// The error view keeps change and remove available, wired to the same actions as the
			// details view.
			ErrorViewModel viewModel = new ErrorViewModel(errorEventArgs, m_allowModification);
			viewModel.AssociationButtonContext.OnAssociationChange += delegate (object sender, EventArgs eventArgs) 
			{
				ShowProjectChooserDialog();
			};
			viewModel.AssociationButtonContext.OnAssociationRemove += delegate (object sender, EventArgs eventArgs)
			{
				m_connectAssociateModel.ConnectProjectId = new Guid?();
				ShowNoAssociationView();
			};

			errorView.DataContext = viewModel;
			RootControl.Content = errorView;
		}

		#endregion
	}
}
