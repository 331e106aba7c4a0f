/*
 * Exposes a command that raises OnCreateAssociation. allowModification fixes whether the command
 * is enabled, since nothing here changes that state afterwards.
 */
using System;
using System.Windows.Input;
using ConnectProjectsIntegration.Ui.Utils;

namespace ConnectProjectsIntegration.Ui.ProjectPropertiesPage
{
    internal class NoAssociationViewModel : IViewModel
    {
        public NoAssociationViewModel(bool allowModification)
        {
            // Executing the command does nothing when there are no OnCreateAssociation
            // subscribers.
            CreateAssociationCommand = new SimpleCommand((obj) => ConnectProjectsIntegration.Ui.Utils.EventHandlerRaiser.Raise(OnCreateAssociation, this, EventArgs.Empty), allowModification);
        }

        public ICommand CreateAssociationCommand
        {
            get;
            private set;
        }

        public event EventHandler OnCreateAssociation;
    }
}
