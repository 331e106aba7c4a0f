/*
 * Adds a local .rvt file, picked in a file dialog, as a new item of a project folder. Execute runs
 * the dialog, takes the project lock, looks the folder up again by Id and rejects a path already
 * in the project. On success it adds the item to both the folder and the project, marks the lock
 * for update, and moves the browser to the new item.
 */
using PwdiProject;
using System.IO;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Utils;
using System.Windows;
using Microsoft.Win32;
using System.Linq;
using ProjectPlugin.Utils;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public class AddLocalItemCommand : ObservableCommand
    {
        /// <summary>
        /// Execute replaces this with the resolved folder. It becomes null when that folder is
        /// gone, which disables the command through CanExecute.
        /// </summary>
        private ProjectFolder _projectFolder;

        public AddLocalItemCommand(ProjectFolder projectFolder) : base()
        {
            _projectFolder = projectFolder;
        }

        public override void Execute(object parameter)
        {
            using (new ScopesLogger())
            {
                // select local item
                var ofd = new OpenFileDialog { Multiselect = false, Title = LocalizedStrings.AddLocalItemCommand_Execute_Select_local_Revit_project, Filter = LocalizedStrings.AddLocalItemCommand_Execute_Revit_Projects___rvt+"|*.rvt" };
                var projDoc = Application.Instance.ProjectDocument;
                Application.Instance.ProjectViewModel.Update(_projectFolder);
                // Cancelling the dialog exits before any lock is taken.
                if (ofd.ShowDialog() != true) return;
                using (var locker = new ProjectLocker(projDoc))
                {
                    if (!locker.Locked)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.AddRevitServerItemCommand_Execute_Cannot_lock_project, LocalizedStrings.AddLocalItemCommand_Execute_Add_local_Revit_Project_item, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                    // The folder is looked up again by Id in the project document, and later runs
                    // keep this instance.
                    _projectFolder = projDoc.Project.GetAllFolders().FirstOrDefault(f => f.Id == _projectFolder.Id);
                    if (_projectFolder == null)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.AddRevitServerItemCommand_Execute_Cannot_resolve_the_folder, LocalizedStrings.AddLocalItemCommand_Execute_Add_local_Revit_Project_item, MessageBoxButton.OK, MessageBoxImage.Error);
                        RaiseCanExecuteChanged();
                        return;
                    }
                    // Mapped-drive paths are converted to network form, and the result is both the
                    // RepositoryId and the RepositoryPath of a Local repository reference.
                    var path = DmsExtenstions.GetNetworkPathFromMappedDrivePath(ofd.FileName);
                    var pi = new ProjectItem
                    {
                        Name = Path.GetFileName(ofd.FileName),
                        Document = new RepositoryObjectRef { Repository = new Repository { RepositoryType = RepositoryType.Local }, RepositoryId = path, RepositoryPath = path },   
                        ParentFolder = _projectFolder
                    };

                    // The path is rejected when CanSetRepositoryId refuses it; the message reports
                    // the document as already in the project.
                    if (!pi.CanSetRepositoryId(path))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.TheDocumentIsAlreaadyInProject, LocalizedStrings.AddLocalItemCommand_Execute_Add_local_Revit_Project_item, MessageBoxButton.OK, MessageBoxImage.Error);
                        RaiseCanExecuteChanged();
                        return;
                    }
                    _projectFolder.Add(pi);
                    projDoc.Project.Add(pi);
                    // Set only after the item has been added to both the folder and the project.
                    locker.NeedUpdate = true;
                    Application.Instance.ProjectViewModel.Update(_projectFolder);
                    Application.Instance.ProjectViewModel.Navigate(pi);
                }
            }
        }

        public override bool CanExecute(object parameter)
        {
            return _projectFolder != null;
        }
    }
}
