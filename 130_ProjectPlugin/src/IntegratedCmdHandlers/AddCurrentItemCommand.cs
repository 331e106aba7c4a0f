/*
 * Adds the Revit document open in the active UI document to a project folder, then marks the
 * document as belonging to this project. Execute first reloads a local workshared copy from
 * central. It then compares the project id stored in the document with the current project. If the
 * document's repository id is already in a working-location folder, the command only re-associates
 * it. Otherwise it locks the project, looks the folder up again, works out the document's path and
 * repository type, and builds a ProjectItem. It adds the item to both the folder and the project,
 * refreshes the view model and finally writes the association. CanExecute allows this only for a
 * folder and a writable active document that has a path.
 */
using System;
using System.Linq;
using System.Windows;
using Autodesk.Revit.DB;
using ProjectPlugin.Utils;
using ProjectPlugin.Utils.Dms.Provider;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Utils;
using SolriLia;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    public class AddCurrentItemCommand : ObservableCommand
    {
        /// <summary>
        /// Execute replaces this reference with the folder instance found in the current project,
        /// or with null if that folder is gone, so later runs and CanExecute use the replaced
        /// value.
        /// </summary>
        private ProjectFolder _projectFolder;

        public AddCurrentItemCommand(ProjectFolder projectFolder)
        {
            _projectFolder = projectFolder;
        }

        public override void Execute(object parameter)
        {
            using (new ScopesLogger())
            {
                var doc = Application.Instance.UIApp.ActiveUIDocument.Document;
                // For a local copy, the latest central changes are pulled first so that the
                // association and repository checks below see central's state. A failed reload is
                // only logged as an error, and the command goes on with the local state.
                if (RevitUtils.IsLocalCopy(doc))
                {
                    try
                    {
                        doc.ReloadLatest(new ReloadLatestOptions());
                    }
                    catch
                    {
                        Ump.Provider.WriteError(LocalizedStrings.AddCurrentItemCommand_Execute_Failed_to_reload_the_latest_changes_from_Central_File, false);
                    }
                }

                var thisProjectId = new ProjectId(Application.Instance.ProjectDocument);

                var otherProject = RevitUtils.GetAssociatedProject(doc);
                // This is true only when the document already stores a project id with the same
                // Odmaid as the current project. In that case no association is written later, and
                // the user is only told it already exists.
                bool skipAssociation = false;
                if (!string.IsNullOrEmpty(otherProject))
                {
                    var otherProjectId = new ProjectId(otherProject);
                    skipAssociation = thisProjectId.Odmaid == otherProjectId.Odmaid;
                    if (!skipAssociation)
                    {
                        // The document belongs to a different project, so moving it needs
                        // confirmation. Answering No leaves before anything is locked or changed.
                        if (Ump.Provider.MsgBox(string.Format(LocalizedStrings.AddCurrentItemCommand_Execute_, otherProjectId.Name),
                        LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association, MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No)
                            return;   
                    }
                }

                // The returned item is used only for its Document.RepositoryId, which is checked
                // against every item document in the working-location folders.
                var existingItem = RevitUtils.GetProjectItem(doc, false, false, false);

                // A match means this document is already part of the project, so no new item is
                // created, and every path in this branch ends at the return below.
                if (existingItem != null && Application.Instance.ProjectDocument.Project.Folders.Where(f => f.FolderRole == FolderRole.WorkingLocation).Any(f => f.Items.Any(itm => (itm.Document != null && itm.Document.RepositoryId == existingItem.Document.RepositoryId))))
                {
                    // A non-local document just gets a stop message. A local copy goes on to
                    // re-association, because the item exists but the document may still carry
                    // another project's id or none.
                    if (!RevitUtils.IsLocalCopy(doc))
                        Ump.Provider.MsgBox(LocalizedStrings.AddCurrentItemCommand_Execute_The_document_is_allredy_added,
                        LocalizedStrings.AddCurrentItemCommand_Execute_Add_current_document, MessageBoxButton.OK,
                        MessageBoxImage.Stop);
                    else
                    {
                        if (skipAssociation)
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.AddCurrentItemCommand_Execute_Revit_Document_is_already_associated_with_this_project_,
                            LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association, MessageBoxButton.OK,
                            MessageBoxImage.Information);
                            return;
                        }
                        // When association is not possible, the command ends without a message.
                        if (!RevitUtils.IsAssociateToProjectPossible(doc))
                            return;
                        // The association is written inside the project browser's command context,
                        // and the lambda returns true whatever the outcome. After a successful
                        // write, the message tells the user to synchronise a workshared document
                        // or save a plain one, or the association is not kept.
                        PwdiProjectBrowserCommand.ExecuteInCommandContext(() =>
                        {
                            if (RevitUtils.SetAssociatedProject(doc, thisProjectId.Id))
                                Ump.Provider.MsgBox(
                                    (Application.Instance.UIApp.ActiveUIDocument.Document.IsWorkshared
                                        ? LocalizedStrings.
                                            AssociateCommandPwdiHandler_WillStart_Document_should_be_synchronised_to_keep_association
                                        : LocalizedStrings.
                                            AssociateCommandPwdiHandler_WillStart_Document_should_be_saved_to_keep_association),
                                    LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association,
                                    MessageBoxButton.OK, MessageBoxImage.Information);
                            else
                                Ump.Provider.MsgBox(
                                LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Association_is_failed,
                                LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association,
                                MessageBoxButton.OK, MessageBoxImage.Stop);
                            return true;
                        });
                    }

                    return;
                }
				
                // Everything below runs under the project lock, which is disposed when this block
                // exits. If the lock cannot be taken, the command stops with a message and changes
                // nothing.
                using (var pl = new ProjectLocker(Application.Instance.ProjectDocument))
                {
                    if (!pl.Locked)
                    {
                        Ump.Provider.MsgBox(
                            LocalizedStrings.AddRevitServerItemCommand_Execute_Cannot_lock_project,
                            LocalizedStrings.AddCurrentItemCommand_Execute_Add_current_document,
                            MessageBoxButton.OK,
                            MessageBoxImage.Stop);
                        return;
                    }
                    // The folder passed to the constructor may come from an earlier copy of the
                    // project, so it is looked up again by Id among all folders of the current
                    // project after locking.
                    _projectFolder = Application.Instance.ProjectDocument.Project.GetAllFolders().FirstOrDefault(
                       f => f.Id == _projectFolder.Id);

                    if (null == _projectFolder)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.AddRevitServerItemCommand_Execute_Cannot_resolve_the_folder,
                                                    LocalizedStrings.AddCurrentItemCommand_Execute_Add_current_document,
                                                    MessageBoxButton.OK,
                                                    MessageBoxImage.Stop);
                        // The field is now null, so raising CanExecuteChanged makes CanExecute
                        // report false and disables the command.
                        RaiseCanExecuteChanged();
                        return;
                    }


                    // The path is chosen in this order: for a local copy, the central path from
                    // GetCentralFilePath, then the worksharing central model path in user-visible
                    // form; for any document, or if both are empty, doc.PathName.
                    string docPath = "";
                    if (RevitUtils.IsLocalCopy(doc))
                    {
                        docPath = Application.Instance.GetCentralFilePath(doc.PathName);
                        if (string.IsNullOrEmpty(docPath))
                            docPath = ModelPathUtils.ConvertModelPathToUserVisiblePath(doc.GetWorksharingCentralModelPath());
                    }
                    
                    if (string.IsNullOrEmpty(docPath))
                        docPath = doc.PathName;

                    if (string.IsNullOrEmpty(docPath))
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.AddCurrentItemCommand_Execute_Cannot_determine_the_location_of_current_document_,
                            LocalizedStrings.AddCurrentItemCommand_Execute_Add_current_document, MessageBoxButton.OK,
                            MessageBoxImage.Stop);
                        return;
                    }

                    // odmaid stays empty for A360 paths. For other paths, a ProjectWise real path
                    // replaces docPath when one is found, and that path is then asked for its
                    // odmaid.
                    var odmaid = "";
                    if (!RevitUtils.IsA360Path(docPath))
                    {
                        var realpath = Application.FixProjectWiseDocumentRealPath(docPath);
                        if (!string.IsNullOrEmpty(realpath))
                            docPath = realpath;

                        odmaid = docPath.GetOdmaidWithConnectionSwitch();
                    }
                    // Outside A360, a mapped drive path is turned into its network form, which
                    // becomes both the id and the moniker unless a later branch replaces them.
                    var dmsPath = RevitUtils.IsA360Path(docPath)? docPath : DmsExtenstions.GetNetworkPathFromMappedDrivePath(docPath);
                    var id = dmsPath;
                    var moniker = dmsPath;

                    // The repository type is chosen by priority. A non-empty odmaid gives PW, with
                    // the odmaid as the id and a moniker from DocumentInfo. Otherwise a Revit
                    // Server-looking path gives RevitServer, and an A360 path gives A360. Example:
                    // a network path with no odmaid that matches neither pattern stays
                    // LocalOrNetwork, with that path as both the id and the moniker.
                    var type = RepositoryType.LocalOrNetwork;
                    if (!string.IsNullOrEmpty(odmaid))
                    {
                        type = RepositoryType.PW;
                        id = odmaid;
                        moniker = DocumentInfo.GetMoniker(odmaid);
                    }
                    else if (RevitServer.RevitServerProvider.LooksLikeRevitServerPath(id))
                    {
                        type = RepositoryType.RevitServer;
                    }
                    else if (RevitUtils.IsA360Path(id))
                    {
                        // For cloud models, the model GUID and project GUID are read from
                        // non-public instance properties of Document through reflection. They are
                        // combined with the visible path into a CloudDocId, whose string form
                        // becomes the repository id.
                        var docCloudModelGUIDProp = doc.GetType().GetProperty("CloudModelGUID", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.GetProperty);
                        var modelGuid = (Guid)docCloudModelGUIDProp.GetValue(doc);
                        var docWorksharingProjectGUIDProp = doc.GetType().GetProperty("WorksharingProjectGUID", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.GetProperty);
                        var projectGuid = (Guid)docWorksharingProjectGUIDProp.GetValue(doc);
                        var cloudId = new Cloud.CloudDocId {VisualPath = moniker, ModelGuid = modelGuid, ProjectGuid = projectGuid};
                        id = cloudId.ToString();
                        type = RepositoryType.A360;
                    }

                    // The item name is the file name of docPath, which for ProjectWise documents
                    // is the fixed real path, not the local copy's name.
                    var name = System.IO.Path.GetFileName(docPath);
                    var item = new ProjectItem
                    {
                        Name = name,
                        Document = new RepositoryObjectRef
                        {
                            Repository = new Repository { RepositoryType = type },
                            RepositoryId = id,
                            RepositoryPath = moniker,
                            OriginalName = name
                       },
                    };
                    // ProjectWise items also record their DMS version and, as
                    // ActualVersionRepositoryId, the original document's id.
                    if (type == RepositoryType.PW)
                    {
                        item.DmsVersion = DocumentInfo.GetVersion(id);
                        item.Document.ActualVersionRepositoryId = DocumentInfo.GetOriginalDocument(id);
                    }

                    // The item goes into both the folder and the project's own list, and
                    // NeedUpdate marks the locked project as changed.
                    _projectFolder.Add(item);
                    Application.Instance.ProjectDocument.Project.Add(item);
                    pl.NeedUpdate = true;

                    // The folder is refreshed so the new item is shown, and the browser then moves
                    // to it.
                    Application.Instance.ProjectViewModel.Update(_projectFolder);
                    Application.Instance.ProjectViewModel.Navigate(item);
                    
                    // This is the same association ending as in the duplicate branch, but it runs
                    // after the item has been added, so leaving early here still keeps the new
                    // item.
                    if (skipAssociation)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.AddCurrentItemCommand_Execute_Revit_Document_is_already_associated_with_this_project_,
                        LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association, MessageBoxButton.OK,
                        MessageBoxImage.Information);
                        return;
                    }
                    if (!RevitUtils.IsAssociateToProjectPossible(doc))
                        return;
                    PwdiProjectBrowserCommand.ExecuteInCommandContext(() =>
                    {
                        // The project id is built again from the current project document, not
                        // taken from thisProjectId.
                        if (RevitUtils.SetAssociatedProject(doc, new ProjectId(Application.Instance.ProjectDocument).Id))
                            Ump.Provider.MsgBox(
                                (Application.Instance.UIApp.ActiveUIDocument.Document.IsWorkshared
                                    ? LocalizedStrings.
                                        AssociateCommandPwdiHandler_WillStart_Document_should_be_synchronised_to_keep_association
                                    : LocalizedStrings.
                                        AssociateCommandPwdiHandler_WillStart_Document_should_be_saved_to_keep_association),
                                LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association,
                                MessageBoxButton.OK, MessageBoxImage.Information);
                        else
                            Ump.Provider.MsgBox(
                            LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Association_is_failed,
                            LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association,
                            MessageBoxButton.OK, MessageBoxImage.Stop);
                        return true;
                    });
                }
            }
        }

        /// <summary>
        /// The command is available only when there is a folder and an active document that is not
        /// read-only and has a non-empty PathName.
        /// </summary>
        public override bool CanExecute(object parameter)
        {
            return _projectFolder != null && Application.Instance.UIApp.ActiveUIDocument != null &&
                   Application.Instance.UIApp.ActiveUIDocument.Document != null &&
                   !Application.Instance.UIApp.ActiveUIDocument.Document.IsReadOnlyFile &&
                   !string.IsNullOrEmpty(Application.Instance.UIApp.ActiveUIDocument.Document.PathName);
        }
    }
}
