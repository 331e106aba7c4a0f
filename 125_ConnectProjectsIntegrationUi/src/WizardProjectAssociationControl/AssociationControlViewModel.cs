/*
 * Backs the wizard's association control. It turns the shared IAssociationChoice into a property
 * list for display and offers commands to open the chooser through OnChooseProject or to clear the
 * choice. The constructor subscribes to the choice's PropertyChanged, and every change rebuilds
 * the list and the clear command's enabled state. Dispose removes that subscription.
 */
using System;
using System.Collections.Generic;
using System.Windows.Input;

using Bentley.Recommendation.API.V1;
using ConnectProjectsIntegration.Ui.Utils;

#pragma warning disable 1591

namespace ConnectProjectsIntegration.Ui.WizardProjectAssociationControl
{
	internal class AssociationControlViewModel : ViewModelBase, IDisposable
	{
		private IEnumerable<ProjectProperty> m_projectProperties;

		public AssociationControlViewModel(System.Windows.Threading.Dispatcher dispatcher, IAssociationChoice associationChoice)
			: base(dispatcher)
		{
			if(associationChoice == null)
			{
				Logging.LogError(Logging.GetMyNameSpace(this, ".ctor"), "Invalid parameter 'associationChoice' passed to function.");
				throw new ArgumentNullException("associationChoice");
			}

			AssociationChoice = associationChoice;
			// This subscription is why the class is disposable and why the router registers it in
			// Disposables.
			AssociationChoice.PropertyChanged += OnAssociationChoiceChanged;
			ChooseProjectCommand = new SimpleCommand(delegate(object obj)
			{
				EventHandlerRaiser.Raise(OnChooseProject, this, EventArgs.Empty);
			}, true);
			ClearSelectionCommand = new SimpleCommand(delegate(object obj)
			{
				// With the AssociationChoice class, setting null raises PropertyChanged, which
				// leads back to RefreshByAssociationChoice and disables this command.
				AssociationChoice.ChosenProject = null;
			}, false);
			RefreshByAssociationChoice();
		}

		public IAssociationChoice AssociationChoice
		{
			get;
			private set;
		}

		public void OnAssociationChoiceChanged(object sender, System.ComponentModel.PropertyChangedEventArgs eventArgs)
		{
			// Any property name triggers a full refresh.
			RefreshByAssociationChoice();
		}

		private void RefreshByAssociationChoice()
		{
			if (AssociationChoice.ChosenProject != null)
			{
				List<string> ignoreProperties = ProjectProperties.GetDefaultPropertyIgnoreList();
				// Extends the default ignore list with "Active" so that this property is also
				// hidden in the wizard.
				ignoreProperties.Add("Active");
				ChosenProjectProperties = ProjectProperties.Create(AssociationChoice.ChosenProject.Value, ignoreProperties);
			}
			else
			{
				ChosenProjectProperties = null;
			}

			ClearSelectionCommand.CanExecute = AssociationChoice.ChosenProject != null;
		}

		public IEnumerable<ProjectProperty> ChosenProjectProperties
		{
			get { return m_projectProperties; }
			private set { SetPropertyAndNotify(ref m_projectProperties, value); }
		}

		public ICommand ChooseProjectCommand
		{
			get;
			private set;
		}

		public event EventHandler OnChooseProject;

		public SimpleCommand ClearSelectionCommand
		{
			get;
			private set;
		}

		#region IDisposable Members

		public void Dispose()
		{
			AssociationChoice.PropertyChanged -= OnAssociationChoiceChanged;
		}
		#endregion
	}
}
