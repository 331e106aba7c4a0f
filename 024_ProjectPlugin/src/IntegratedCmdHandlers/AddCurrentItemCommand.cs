/*
 * Adds the active Revit document to a project folder as a project item, or, when a Local-role
 * folder already holds it, offers to associate the document with the current project instead.
 * Execute first refreshes the folder view and, for local copies, reloads the latest central
 * changes. It then compares the project stored in the document with the open project. Adding
 * happens under a ProjectLocker: the folder is re-resolved, the source path and repository type
 * (ProjectWise, Revit Server, A360 or Local) are worked out, and the new item is added, shown and
 * then associated.
 */
using System;
using System.Linq;
using System.Windows;
using PwdiProject;
using PwdiProjectPresentation;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Utils;
using SolriLia;
using ProjectPlugin;
using ProjectPlugin.Cloud;
using ProjectPlugin.Utils;
using static ProjectPlugin.Utils.ClassicIntegration;

namespace ProjectPlugin.IntegratedCmdHandlers
{
    /// <summary>
    /// Command bound to one target folder; CanExecute only enables it for an open, writable
    /// document that has a saved path.
    /// </summary>
    public class AddCurrentItemCommand : ObservableCommand
    {
        /// <summary>
        /// Target folder; Execute replaces it with the instance found by Id inside the locked
        /// project, or with null when none matches, which turns CanExecute off.
        /// </summary>
        private ProjectFolder _projectFolder;

        public AddCurrentItemCommand(ProjectFolder projectFolder)
        {
            _projectFolder = projectFolder;
        }

        /// <summary>
        /// Both branches end in the same association step; only the branch for a document not yet
        /// listed creates a project item and reloads the issues project.
        /// </summary>
        public override void Execute(object parameter)
        {
            using (new ScopesLogger())
            {
                var document = Application.Instance.ProjectDocument;
                var doc = Application.Instance.UIApp.ActiveUIDocument.Document;

                // Refreshes the folder before any checks, so the view is current even if Execute
                // returns early.
                Application.Instance.ProjectViewModel.Update(_projectFolder);

                // For a local copy of a workshared model, pulls central changes first; a failed
                // reload is only logged and the command carries on.
                if (RevitUtils.IsLocalCopy(doc))
                {
                    try
                    {
                        doc.ReloadLatest(new Autodesk.Revit.DB.ReloadLatestOptions());
                    }
                    catch
                    {
                        Ump.Provider.WriteError(LocalizedStrings.AddCurrentItemCommand_Execute_Failed_to_reload_the_latest_changes_from_Central_File);
                    }
                }

                // Association is decided by comparing Odmaid values, e.g. a document tagged with
                // another project's id yields false and a Yes/No prompt naming that project.
                var thisProjectId = new ProjectId(Application.Instance.ProjectDocument);
                var docProjectId = RevitUtils.GetAssociatedProject(doc);
                bool ProjectIsAssociated = false;
                // A document with no stored project skips the prompt and keeps ProjectIsAssociated
                // false.
                if (!string.IsNullOrEmpty(docProjectId))
                {
                    var projectId = new ProjectId(docProjectId);
                    ProjectIsAssociated = thisProjectId.Odmaid == projectId.Odmaid;
                    // Answering No aborts the whole command; Yes continues with
                    // ProjectIsAssociated still false, so the document is later re-associated.
                    if (!ProjectIsAssociated)
                        if (Ump.Provider.MsgBox(string.Format(LocalizedStrings.AddCurrentItemCommand_Execute_, projectId.Name), 
                            LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association, MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No) return;
                }

                var existingItem = RevitUtils.GetProjectItem(doc, false);
                var folders = document.Project.Folders.Where(f => f.FolderRole == FolderRole.Local);
                // Duplicate test: any item in a Local-role folder whose Document has the same
                // RepositoryId; items without a Document are skipped.
                if (existingItem != null && folders.Any(f => f.Items.Any(itm => itm.Document != null && itm.Document.RepositoryId == existingItem.Document.RepositoryId)))
                {
                    // A duplicate that is not a local copy only gets an "already added" message
                    // and nothing else happens.
                    if (!RevitUtils.IsLocalCopy(doc))
                        Ump.Provider.MsgBox(LocalizedStrings.AddCurrentItemCommand_Execute_The_document_is_allredy_added, 
                            LocalizedStrings.AddCurrentItemCommand_Execute_Add_current_document, MessageBoxButton.OK, MessageBoxImage.Hand);
                    else
                    {
                        // Already listed and already tied to this project: nothing left to do.
                        if (ProjectIsAssociated)
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.AddCurrentItemCommand_Execute_Revit_Document_is_already_associated_with_this_project_,
                            LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association, MessageBoxButton.OK, MessageBoxImage.Asterisk);
                            return;
                        }

                        // When association is not possible the command stops without a message
                        // from this code.
                        if (!RevitUtils.IsAssociateToProjectPossible(doc))
                            return;

                        // Writes the project id into the document through the browser command
                        // context; the follow-up message says to synchronise for workshared models
                        // and to save otherwise.
                        PwdiProjectBrowserCommand.ExecuteInCommandContext(() =>
                        {
                            if (RevitUtils.SetAssociatedProject(doc, thisProjectId.Id))
                            {
                                Ump.Provider.MsgBox(Application.Instance.UIApp.ActiveUIDocument.Document.IsWorkshared ? LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Document_should_be_synchronised_to_keep_association :
                           LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Document_should_be_saved_to_keep_association, LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association
                            , MessageBoxButton.OK, MessageBoxImage.Asterisk);
                            }
                            else
                                Ump.Provider.MsgBox(LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Association_is_failed, 
                                    LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association, MessageBoxButton.OK, MessageBoxImage.Hand);
                            return true;
                        });
                    }
                }
                else
                {
                    // All project edits below happen only while the lock is held; if it cannot be
                    // taken, nothing is changed.
                    using (var locker = new ProjectLocker(document))
                    {
                        if (!locker.Locked)
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.AddRevitServerItemCommand_Execute_Cannot_lock_project, LocalizedStrings.AddCurrentItemCommand_Execute_Add_current_document, MessageBoxButton.OK,
                                MessageBoxImage.Hand);
                            return;
                        }

                        // Looks the folder up again inside the locked project so the item is added
                        // to the instance that gets saved, not to a possibly stale copy.
                        _projectFolder = document.Project.GetAllFolders().FirstOrDefault(f => (f).Id == (_projectFolder).Id);
                        if (_projectFolder == null)
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.AddRevitServerItemCommand_Execute_Cannot_resolve_the_folder, LocalizedStrings.AddCurrentItemCommand_Execute_Add_current_document, MessageBoxButton.OK,
                                MessageBoxImage.Hand);
                            // _projectFolder is now null, so listeners must re-query CanExecute,
                            // which now returns false.
                            RaiseCanExecuteChanged();
                            return;
                        }

                        // Source path order: for a local copy, the central path from the
                        // application, then the worksharing central model path; otherwise, or if
                        // both are empty, the document's own path.
                        string filePath = "";
                        if (RevitUtils.IsLocalCopy(doc))
                        {
                            filePath = Application.Instance.GetCentralFilePath(doc.PathName);
                            if (String.IsNullOrEmpty(filePath))
                                filePath = Autodesk.Revit.DB.ModelPathUtils.ConvertModelPathToUserVisiblePath(doc.GetWorksharingCentralModelPath());
                        }

                        if (string.IsNullOrEmpty(filePath))
                            filePath = doc.PathName;

                        if (string.IsNullOrEmpty(filePath))
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.AddCurrentItemCommand_Execute_Cannot_determine_the_location_of_current_document_, LocalizedStrings.AddCurrentItemCommand_Execute_Add_current_document, MessageBoxButton.OK,
                                MessageBoxImage.Hand);
                            return;
                        }
                        var odmaId = "";
                        // A360 paths skip the ProjectWise path correction and the ODMA lookup, so
                        // odmaId stays empty for them.
                        if (!RevitUtils.IsA360Path(filePath))
                        {
                            var sourcePath = Application.FixProjectWiseDocumentRealPath(filePath);
                            if (!string.IsNullOrEmpty(sourcePath)) filePath = sourcePath;

                            odmaId = filePath.GetOdmaidWithConnectionSwitch();
                        }

                        // Mapped-drive paths are turned into network paths; A360 paths are kept
                        // unchanged.
                        var networkPath = RevitUtils.IsA360Path(filePath) ? filePath : DmsExtenstions.GetNetworkPathFromMappedDrivePath(filePath);
                        var id = networkPath;
                        var repositoryPath = networkPath;
                        // Defaults for a plain file: Local type, with the network path used as
                        // both id and repository path.
                        var repositoryType = RepositoryType.Local;
                        // Checks run in order: an ODMA id means ProjectWise, then a Revit Server
                        // path, then A360; the first match wins.
                        if (!string.IsNullOrEmpty(odmaId))
                        {
                            repositoryType = RepositoryType.PW;
                            id = odmaId;
                            // For ProjectWise the id is the ODMA id and the repository path is its
                            // DMS moniker, not the file path.
                            repositoryPath = Dms.Provider.DocumentInfo.GetMoniker(odmaId);
                        }
                        else if (RevitServer.RevitServerProvider.LooksLikeRevitServerPath(id))
                        {
                            repositoryType = RepositoryType.RevitServer;
                        }
                        else if (RevitUtils.IsA360Path(id))
                        {
                            // Reads the non-public cloud model and project GUIDs from the document
                            // by reflection; with the visible path they form the CloudDocId string
                            // used as the item id.
                            var modelGuid = (Guid)doc.GetType().GetProperty("CloudModelGUID",
                               System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance |
                               System.Reflection.BindingFlags.GetProperty).GetValue(doc);
                            var projectGuid = (Guid)doc.GetType().GetProperty("WorksharingProjectGUID",
                               System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance |
                               System.Reflection.BindingFlags.GetProperty).GetValue(doc);
                            var cloudDocId = new CloudDocId(); 
                            cloudDocId.VisualPath = networkPath;
                            cloudDocId.ModelGuid = modelGuid;
                            cloudDocId.ProjectGuid = projectGuid;
                            id = cloudDocId.ToString();
                            repositoryType = RepositoryType.A360;
                        }

                        // Item name is the file name, or the DMS name for ProjectWise;
                        // OriginalName always keeps the file name.
                        var docName = System.IO.Path.GetFileName(filePath);
                        var name = docName;
                        if (RepositoryType.PW == repositoryType)
                            name = Dms.Provider.DocumentInfo.GetName(odmaId);

                        var pi = new ProjectItem()
                        {
                            Name = name,
                            Document = new RepositoryObjectRef()
                            {
                                Repository = new Repository { RepositoryType = repositoryType },
                                RepositoryId = id,
                                RepositoryPath = repositoryPath,
                                OriginalName = docName,
                            }
                        };
                        // ProjectWise items also record the DMS version and the id of the original
                        // document.
                        if (repositoryType == RepositoryType.PW)
                        {
                            pi.DmsVersion = Dms.Provider.DocumentInfo.GetVersion(id);
                            pi.Document.ActualVersionRepositoryId = Dms.Provider.DocumentInfo.GetOriginalDocument(id);
                        }

                        // Adds the item to both the folder and the project, then flags the lock so
                        // its disposal knows the project changed.
                        _projectFolder.Add(pi);
                        document.Project.Add(pi);
                        locker.NeedUpdate = true;
                        Application.Instance.ProjectViewModel.Update(_projectFolder);
                        Application.Instance.ProjectViewModel.Navigate(pi);

                        // Same association step as in the duplicate branch, but the project id is
                        // rebuilt from the project document here.
                        if (ProjectIsAssociated)
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.AddCurrentItemCommand_Execute_Revit_Document_is_already_associated_with_this_project_,
                            LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association, MessageBoxButton.OK, MessageBoxImage.Asterisk);
                            return;
                        }

                        if (!RevitUtils.IsAssociateToProjectPossible(doc))
                            return;

                        PwdiProjectBrowserCommand.ExecuteInCommandContext(() =>
                        {
                            if (RevitUtils.SetAssociatedProject(doc, new ProjectId(Application.Instance.ProjectDocument).Id))
                            {
                                Ump.Provider.MsgBox(Application.Instance.UIApp.ActiveUIDocument.Document.IsWorkshared ? LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Document_should_be_synchronised_to_keep_association :
                           LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Document_should_be_saved_to_keep_association, LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association
                            , MessageBoxButton.OK, MessageBoxImage.Asterisk);
                            }
                            else
                                Ump.Provider.MsgBox(LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Association_is_failed, LocalizedStrings.AssociateCommandPwdiHandler_WillStart_Project_association, MessageBoxButton.OK,
                                   MessageBoxImage.Hand);
                            return true;
                        });
                        // Reached only when association was attempted, after the association
                        // callback has been handed to the command context.
                        Application.Instance.ReloadIssuesProject();
                    }
                }
            }
        }

        /// <summary>
        /// Requires a target folder and an active document that is not read-only and has a
        /// non-empty path; unsaved documents stay disabled.
        /// </summary>
        public override bool CanExecute(object parameter)
        {
            return _projectFolder != null &&
                Application.Instance.UIApp.ActiveUIDocument != null &&
                Application.Instance.UIApp.ActiveUIDocument.Document != null &&
                !Application.Instance.UIApp.ActiveUIDocument.Document.IsReadOnlyFile &&
                 !string.IsNullOrEmpty(Application.Instance.UIApp.ActiveUIDocument.Document.PathName);
        }
    }
}
