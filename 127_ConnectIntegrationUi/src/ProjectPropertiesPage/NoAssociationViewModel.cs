/*
 * Exposes one command that raises OnCreateAssociation for subscribers; the constructor flag sets
 * whether the command is enabled, and nothing in this class changes it later.
 */
using System;
using System.Windows.Input;
using ConnectIntegration.Ui.Utils;

namespace ConnectIntegration.Ui.ProjectPropertiesPage
    {
    internal class NoAssociationViewModel : IViewModel
        {
        public NoAssociationViewModel(bool allowModification)
            {
            CreateAssociationCommand = new SimpleCommand((obj) => OnCreateAssociation.Raise(this, EventArgs.Empty), allowModification);
            }

        public ICommand CreateAssociationCommand { get; private set; }
        
        public event EventHandler OnCreateAssociation;
        }
    }
