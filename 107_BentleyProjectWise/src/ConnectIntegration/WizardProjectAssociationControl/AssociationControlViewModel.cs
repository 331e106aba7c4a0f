/*
 * Shows the project held by a shared association choice as a list of that project's properties. It
 * offers two commands: one asks the owner to let the user pick a project, and the other clears the
 * choice. The view model listens for property changes on the choice and, on each one, rebuilds the
 * list and the clear command's enabled state. Dispose removes that listener.
 */
using Bentley.ProjectWise.ConnectIntegration.Utils;
using Bentley.ProjectWise.Logging.Managed;
using Bentley.ProjectWise.Utils;
using System;
using System.Collections.Generic;
using System.Windows.Input;
using System.Windows.Threading;

namespace Bentley.ProjectWise.ConnectIntegration.WizardProjectAssociationControl
{
    /// <summary>
    /// View-model supporting the <see cref="AssociationControlView"/>.
    /// </summary>
    internal class AssociationControlViewModel : ViewModelBase, IDisposable
    {
        // +===============+===============+===============+===============+===============+=======
        #region Construction

        public AssociationControlViewModel(Dispatcher dispatcher, IAssociationChoice associationChoice) : base(dispatcher)
        {
            if(associationChoice == null)
            {
                Log.Error<AssociationControlViewModel>(@"pwise.aawindms.ConnectIntegration.Ui", this, @"Invalid parameter 'associationChoice' passed to function.");
                throw new ArgumentNullException(@"associationChoice");
            }

            this.AssociationChoice = associationChoice;
            // This subscription keeps the view model reachable from the choice until Dispose
            // removes it.
            this.AssociationChoice.PropertyChanged += this.OnAssociationChoiceChanged;

            this.ChooseProjectCommand = new SimpleCommand(
            (obj) =>
            {
                // The view model does not pick the project itself. A subscriber to OnChooseProject
                // does that and sets the result on the choice.
                EventHandlerRaiser.Raise(this.OnChooseProject, this, EventArgs.Empty);
            },
            true);

            this.ClearSelectionCommand = new SimpleCommand(
                (obj) =>
                {
                    // With AssociationChoice, setting null after a project raises PropertyChanged,
                    // which leads back through RefreshByAssociationChoice to empty the list and
                    // disable this command.
                    this.AssociationChoice.ChosenProject = null;
                },
                false);

            // This has to come after both commands are created, because the refresh sets
            // ClearSelectionCommand.CanExecute.
            RefreshByAssociationChoice();
        }

        #endregion
        // +===============+===============+===============+===============+===============+=======

        // +===============+===============+===============+===============+===============+=======
        #region Properties

        /// <summary>
        /// <see cref="IAssociationChoice"/>
        /// </summary>
        public IAssociationChoice AssociationChoice { get; private set; }

        /// <summary>
        /// Refreshes the shown project properties when the association choice changes.
        /// </summary>
        public void OnAssociationChoiceChanged(object sender, System.ComponentModel.PropertyChangedEventArgs eventArgs)
        {
            // Runs for every property name the choice reports, on whichever thread raised the
            // change.
            RefreshByAssociationChoice();
        }

        private void RefreshByAssociationChoice()
        {
            if (null != this.AssociationChoice.ChosenProject)
            {
                var propertyIgnoreList = ProjectProperties.GetDefaultPropertyIgnoreList();
                // Active is excluded on top of the default list, and nameof yields just the text
                // Active.
                propertyIgnoreList.Add(nameof(this.AssociationChoice.ChosenProject.Active));

                this.ChosenProjectProperties = ProjectProperties.Create(this.AssociationChoice.ChosenProject, propertyIgnoreList);
            }
            else
            {
                this.ChosenProjectProperties = null;
            }

            // The command is enabled only while a project is chosen.
            this.ClearSelectionCommand.CanExecute = null != this.AssociationChoice.ChosenProject;
        }

        public IEnumerable<ProjectProperty> ChosenProjectProperties
        {
            get { return m_projectProperties; }
            private set { SetPropertyAndNotify(ref m_projectProperties, value); }
        }
        private IEnumerable<ProjectProperty> m_projectProperties = null;


        public ICommand ChooseProjectCommand { get; private set; }


        /// <summary>
        /// Event raised when the user wants to choose a project.
        /// </summary>
        public event System.EventHandler OnChooseProject;

        /// <summary>
        /// Gets a command used to clear the selected project.
        /// </summary>
        public SimpleCommand ClearSelectionCommand { get; private set; }
        #endregion
        // +===============+===============+===============+===============+===============+=======

        #region IDisposable
        public void Dispose()
        {
            this.AssociationChoice.PropertyChanged -= this.OnAssociationChoiceChanged;
        }
        #endregion
    }

}
