using System;
using System.Windows.Input;
using ConnectProjectsIntegration.Ui.ProjectChooser;
using ConnectProjectsIntegration.Ui.Utils;

namespace ConnectProjectsIntegration.Ui.ProjectPropertiesPage
{
    /// <summary>
    /// This is the viewmodel for AssociationSplitButton.
    /// </summary>
    internal class AssociationSplitButtonViewModel
    {
        /// <summary>
        /// ViewModel for the Controls.AssociationSplitButton user control.
        /// </summary>
        public AssociationSplitButtonViewModel(bool allowModification)
        {
            this.AllowModification = allowModification;

            this.ChangeAssociationCommand = new SimpleCommand(obj => EventHandlerRaiser.Raise(this.OnAssociationChange, this, EventArgs.Empty),
                                                              this.AllowModification);

            this.RemoveAssociationCommand = new SimpleCommand(obj => EventHandlerRaiser.Raise(this.OnAssociationRemove, this, EventArgs.Empty),
                                                              this.AllowModification);
        }

        /// <summary>
        /// Set this to false to enable read-only mode. Disables the menu options and command buttons.
        /// </summary>
        public bool AllowModification
        {
            get;
            private set;
        }

        public ICommand ChangeAssociationCommand
        {
            get;
            private set;
        }

        public ICommand RemoveAssociationCommand
        {
            get;
            private set;
        }


        /// <summary>
        /// Raised when the user requests to change the active project association.
        /// </summary>
        public event EventHandler OnAssociationChange;

        /// <summary>
        /// Raised when the user requests to remove the active project association.
        /// </summary>
        public event EventHandler OnAssociationRemove;

    }
}
