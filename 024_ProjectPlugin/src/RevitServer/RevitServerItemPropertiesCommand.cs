/*
 * Opens the Revit Server properties dialog for one project item. CanExecute requires a non-null
 * item and a valid Revit Server connection on Application.Instance. It also requires the item's
 * document to belong to a RevitServer repository. Execute builds a DocPropertiesVm and reads its
 * Properties, which fetches the model info from the server. It then shows an error naming the item
 * when that is null, or opens the dialog modally.
 */
using PwdiProjectPresentation;
using static PwdiProjectPresentation.Messages.Ump;
using ProjectWise.Integrations.Common.Utils;

namespace ProjectPlugin.RevitServer
{
    /// <summary>
    /// Command for properties of item for RS provider. 
    /// </summary>
    public class RevitServerItemPropertiesCommand : ObservableCommand
    {
        private readonly PwdiProject.ProjectItem _projectItem;

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="projectItem">Item</param>
        public RevitServerItemPropertiesCommand(PwdiProject.ProjectItem projectItem)
        {
            _projectItem = projectItem;
        }

        /// <summary>
        /// Executes command
        /// </summary>
        /// <param name="parameter">Execute parameter</param>
        public override void Execute(object parameter)
        {
            // The scope logger is disposed when Execute ends, so it covers the fetch and the whole
            // modal dialog.
            using (new ScopesLogger())
            {
                var dpVm = new DocPropertiesVm(Application.Instance.RevitServer, _projectItem);
                // Reading Properties here fetches and caches the model info, so the dialog reuses
                // it instead of asking the server again.
                if (dpVm.Properties == null)
                {
                    Provider.MsgBox(string.Format(PwdiProjectPresentation.LocalizedStrings.ItemNodeViewModel_DocumentPropertiesCmdExecute_The_file_is_not_existing, _projectItem.Name),
                        PwdiProjectPresentation.LocalizedStrings.ItemNodeViewModel_DocumentPropertiesCmdExecute_Properties, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Error);
                    return;
                }

                // The view model is handed to the dialog, which reads the preview and properties
                // from it.
                var f = new RevitServerDocProperties { DocPropertiesVm = dpVm };
                f.ShowDialog();
            }
        }

        /// <summary>
        /// Indicates whether command can be executed
        /// </summary>
        /// <param name="parameter">Execute parameter</param>
        public override bool CanExecute(object parameter)
        {
            // The null check comes first so the later checks can dereference the item.
            if (_projectItem == null)
                return false;
            if (!Application.Instance.RevitServer.IsValid)
                return false;
            // A null Document short-circuits before Repository is read; items stored in other
            // repository types are excluded.
            if (_projectItem.Document == null || _projectItem.Document.Repository.RepositoryType != PwdiProject.RepositoryType.RevitServer)
                return false;
            return _projectItem != null;
        }
    }
}
