/*
 * Adds a Revit Server document to a project folder. Execute shows a RevitServerBrowser that only
 * allows item selection. On OK it locks the project document and finds the folder again by Id in
 * the locked project. It then builds a ProjectItem that refers to the chosen document by full
 * path, adds it to both the folder and the project, and refreshes and navigates the project view.
 * Each failed step shows an error and returns before anything is added.
 */
using System.Linq;
using System.Windows;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;

namespace ProjectPlugin.RevitServer
{
    public class AddRevitServerItemCommand : ObservableCommand
    {
        /// <summary>
        /// Set at construction, then replaced during Execute by the matching folder found in the
        /// locked project.
        /// </summary>
        ProjectFolder _projectFolder;
        public AddRevitServerItemCommand(ProjectFolder projectFolder)
            : base(null, null)
        {
            _projectFolder = projectFolder;
        }
        public override void Execute(object parameter)
        {
            using (var scope = new ScopesLogger())
            {
                var win = new RevitServerBrowser()
                {
                    BrowserVm = new BrowserVm()
                    {
                        OnlyItemsSelectable = true,
                        ShowProjectItems = true,
                        Provider = Application.Instance.RevitServer
                    }
                };
                // The project document is read before the dialog, and the same instance is locked
                // afterwards.
                var pdoc = Application.Instance.ProjectDocument;
                if (win.ShowDialog() == true)
                {
                    // The using block disposes the locker on every path, including the early
                    // returns.
                    using (var locker = new ProjectLocker(pdoc))
                    {
                        if (false == locker.Locked)
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.AddRevitServerItemCommand_Execute_Cannot_lock_project,
                                LocalizedStrings.AddRevitServerItemCommand_Execute_Create_Revit_Server_Item,
                                MessageBoxButton.OK, MessageBoxImage.Error);
                            return;
                        }
                        // The item is added to the folder instance held by the locked project's
                        // folder list, not to the one captured at construction. If none matches,
                        // the field becomes null and CanExecute returns false afterwards.
                        _projectFolder = pdoc.Project.GetAllFolders().FirstOrDefault(f => f.Id == _projectFolder.Id);
                        if (null == _projectFolder)
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.AddRevitServerItemCommand_Execute_Cannot_resolve_the_folder,
                                LocalizedStrings.AddRevitServerItemCommand_Execute_Create_Revit_Server_Item,
                                MessageBoxButton.OK, MessageBoxImage.Error);
                            return;
                        }
                        // Only documents are accepted. Any other selected object ends here with an
                        // error.
                        var doc = win.SelectedItem as RDocument;
                        if (null == doc)
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.AddRevitServerItemCommand_Execute_Cannot_resolve_the_selected_document,
                                LocalizedStrings.AddRevitServerItemCommand_Execute_Create_Revit_Server_Item,
                                MessageBoxButton.OK, MessageBoxImage.Error);
                            return;
                        }
                        var name = doc.Name;
                        // The document's full path serves as both RepositoryId and RepositoryPath.
                        // Its name becomes both the item name and OriginalName.
                        var pi = new ProjectItem()
                        {
                            Name = name,
                            Document = new RepositoryObjectRef()
                            {
                                Repository = new Repository() { RepositoryType = RepositoryType.RevitServer },
                                RepositoryId = doc.FullPath,
                                RepositoryPath = doc.FullPath,
                                OriginalName = name
                            },
                        };
                        _projectFolder.Add(pi);
                        pdoc.Project.Add(pi);
                        // Set only after the item is added, so every early return leaves it false.
                        locker.NeedUpdate = true;
                        Application.Instance.ProjectViewModel.Update(_projectFolder);
                        Application.Instance.ProjectViewModel.Navigate(pi);
                    }
                }
            }

        }

        /// <summary>
        /// Enabled only while a folder reference is held.
        /// </summary>
        public override bool CanExecute(object parameter)
        {
            return _projectFolder != null;
        }
    }
}
