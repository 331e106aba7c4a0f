/*
 * Tree-node view model for an open project: it builds the project's context menu and runs the
 * command behind each entry. Most entries lead to CreateFolder with a folder role and an optional
 * repository. CreateFolder locks the project through ProjectLocker, lets the user pick a location
 * and edit the folder, then adds the folder to both the project model and this node's child list.
 * Other commands link the project to a connected project, save it under a new name and reopen the
 * copy, close it, or unlock and delete a ProjectShareDocument on its server. Children are built
 * lazily with folder nodes first and two mapping nodes last, and CreateFolder keeps that order
 * when it inserts.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using DmsApi;
using DmsApi.Dialogs;
using PwdiProject;
using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.FeatureTracking;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectShare;
using PwdiProjectPresentation.ProjectStorage;
using PwdiProjectPresentation.Resources;
using PwdiProjectPresentation.Utils;
using PwdiProjectPresentationDms;
using SolriLia;

namespace PwdiProjectPresentation.NodeViewModels
{
    public class ProjectNodeViewModel : BaseTreeNodeWithCommandsVm
    {
        /// <summary>
        /// Uses 'as', so this is null when the node's Object is not a Project. The members below
        /// dereference it directly, so the node is expected to wrap a Project.
        /// </summary>
        private Project Project => Object as Project;

        /// <summary>
        /// Only sets the tree icon, a pack URI resource in this assembly. The menu and children are
        /// built later by UpdateContextMenu and the Children getter.
        /// </summary>
        public ProjectNodeViewModel(BaseTreeNodeWithCommandsVm parent, Project p, PwdiProjectPresentation.ProjectPresentation.IProjectHolder ph)
            : base(parent, p, ph)
        {
            Image = "/PwdiProjectPresentation;component/Images/project.png";
        }

        protected override void UpdateContextMenu()
        {
            // The list is rebuilt from scratch on each call. It holds, in order: the two plain
            // folder entries, four location entries that each have Share, PW and file-system
            // sub-entries, and a separator. Document-type-dependent entries, Close and Properties
            // are appended after it.
            _contextMenuItems = new List<ContextMenuItem>
            {
                new ContextMenuItem
                {
                    // Every entry passes Object both as its Parameter and to its command. Each
                    // top-level location entry also has a command of its own that names no
                    // repository, so CreateFolder falls back to its default choice.
                    Name = LocalizedStrings.ProjectNodeViewModel_UpdateContextMenu_Create_Folder___,
                    Parameter = Object,
                    ItemCommand = new ObservableCommand(CreateFolderCmdCanExecute, CreateFolderCmdExecute, Object, CommandId.CreateFolder)
                },
                new ContextMenuItem
                {
                    Name = LocalizedStrings.ProjectNodeViewModel_UpdateContextMenu_Create_Working_Folder___,
                    Parameter = Object,
                    ItemCommand = new ObservableCommand(CreateWorkingFolderCmdCanExecute, CreateWorkingFolderCmdExecute, Object, CommandId.CreateFolder)
                },
                new ContextMenuItem
                {
                    Name = LocalizedStrings.ProjectNodeViewModel_UpdateContextMenu_Add_Content_Location___,
                    Parameter = Object,
                    ItemCommand = new ObservableCommand(CreateContentFolderCmdCanExecute, CreateContentFolderCmdExecute, Object, CommandId.CreateFolder),
                    SubItems = new List<ContextMenuItem>
                    {
                        new ContextMenuItem
                        {
                            // IsVisible is evaluated once, when the menu is built. The Share
                            // entries therefore reflect the connected-project association as it
                            // was at that moment, which is why AssignConnectedProjectCmdExecute
                            // rebuilds the menu after changing it.
                            Name = LocalizedStrings.Share___,
                            IsVisible = Project.IsAssociatedWithConnect(),
                            Parameter = Object,
                            ItemCommand = new ObservableCommand(CreateShareContentFolderCmdCanExecute, CreateShareContentFolderCmdExecute, Object, CommandId.CreateFolder)
                        },
                        new ContextMenuItem
                        {
                            Name = LocalizedStrings.ProjectWise____,
                            Parameter = Object,
                            ItemCommand = new ObservableCommand(CreatePwContentFolderCmdCanExecute, CreatePwContentFolderCmdExecute, Object, CommandId.CreateFolder)
                        },
                        new ContextMenuItem
                        {
                            Name = LocalizedStrings.FileSystem___, 
                            Parameter = Object,
                            ItemCommand = new ObservableCommand(CreateLocalContentFolderCmdCanExecute, CreateLocalContentFolderCmdExecute, Object, CommandId.CreateFolder)
                        }
                    }
                },
                new ContextMenuItem
                {
                    Name = LocalizedStrings.ProjectNodeViewModel_UpdateContextMenu_Add_Publish_Location___,
                    Parameter = Object,
                    ItemCommand = new ObservableCommand(CreatePublishFolderCmdCanExecute, CreatePublishFolderCmdExecute, Object, CommandId.CreateFolder),
                    SubItems = new List<ContextMenuItem>
                    {
                        new ContextMenuItem
                        {
                            // Same visibility rule as the content Share entry: fixed when the menu
                            // is built.
                            Name = LocalizedStrings.Share___,
                            IsVisible = Project.IsAssociatedWithConnect(),
                            Parameter = Object,
                            ItemCommand = new ObservableCommand(CreateSharePublishFolderCmdCanExecute, CreateSharePublishFolderCmdExecute, Object, CommandId.CreateFolder)
                        },
                        new ContextMenuItem
                        {
                            Name = LocalizedStrings.ProjectWise____,
                            Parameter = Object,
                            ItemCommand = new ObservableCommand(CreatePwPublishFolderCmdCanExecute, CreatePwPublishFolderCmdExecute, Object, CommandId.CreateFolder)
                        },
                        new ContextMenuItem
                        {
                            Name = LocalizedStrings.FileSystem___, 
                            Parameter = Object,
                            ItemCommand = new ObservableCommand(CreateLocalPublishFolderCmdCanExecute, CreateLocalPublishFolderCmdExecute, Object, CommandId.CreateFolder)
                        }
                    }
                },
                new ContextMenuItem
                {
                    Name = LocalizedStrings.ProjectNodeViewModel_UpdateContextMenu_Add_Family_Location___,
                    Parameter = Object,
                    ItemCommand = new ObservableCommand(CreateFamilyPublishFolderCmdCanExecute, CreateFamilyPublishFolderCmdExecute, Object, CommandId.CreateFolder),
                    SubItems = new List<ContextMenuItem>
                    {
                        new ContextMenuItem
                        {
                            // Same visibility rule as the other Share entries; the family location
                            // also gets three repository choices.
                            Name = LocalizedStrings.Share___,
                            IsVisible = Project.IsAssociatedWithConnect(),
                            Parameter = Object,
                            ItemCommand = new ObservableCommand(CreateShareFamilyPublishFolderCmdCanExecute, CreateShareFamilyPublishFolderCmdExecute, Object, CommandId.CreateFolder)
                        },
                        new ContextMenuItem
                        {
                            Name = LocalizedStrings.ProjectWise____,
                            Parameter = Object,
                            ItemCommand = new ObservableCommand(CreatePwFamilyPublishFolderCmdCanExecute, CreatePwFamilyPublishFolderCmdExecute, Object, CommandId.CreateFolder)
                        },
                        new ContextMenuItem
                        {
                            Name = LocalizedStrings.FileSystem___,
                            Parameter = Object,
                            ItemCommand = new ObservableCommand(CreateLocalFamilyPublishFolderCmdCanExecute, CreateLocalFamilyPublishFolderCmdExecute, Object, CommandId.CreateFolder)
                        }
                    }
                }
                ,
                new ContextMenuItem
                {
                    Name = LocalizedStrings.ProjectNodeViewModel_UpdateContextMenu_Add_eTransmit_Location___,
                    Parameter = Object,
                    ItemCommand = new ObservableCommand(CreateETransmitFolderCmdCanExecute, CreateETransmitFolderCmdExecute, Object, CommandId.CreateFolder),
                    SubItems = new List<ContextMenuItem>
                    {
                        new ContextMenuItem
                        {
                            // Last of the four Share entries, with the same visibility rule.
                            Name = LocalizedStrings.Share___,
                            IsVisible = Project.IsAssociatedWithConnect(),
                            Parameter = Object,
                            ItemCommand = new ObservableCommand(CreateShareETransmitFolderCmdCanExecute, CreateShareETransmitFolderCmdExecute, Object, CommandId.CreateFolder)
                        },
                        new ContextMenuItem
                        {
                            Name = LocalizedStrings.ProjectWise____,
                            Parameter = Object,
                            ItemCommand = new ObservableCommand(CreatePwETransmitFolderCmdCanExecute, CreatePwETransmitFolderCmdExecute, Object, CommandId.CreateFolder)
                        },
                        new ContextMenuItem
                        {
                            Name = LocalizedStrings.FileSystem___,
                            Parameter = Object,
                            ItemCommand = new ObservableCommand(CreateLocalETransmitFolderCmdCanExecute, CreateLocalETransmitFolderCmdExecute, Object, CommandId.CreateFolder)
                        }
                    }
                },
                
                ContextMenuItem.Separator
            };

            // Assigning a connected project is offered only when the document is not a
            // ProjectShareDocument. AssignConnectedProjectCmdCanExecute narrows it further to
            // hosted documents.
            if (!(_ph.ProjectDocument.Document is ProjectShareDocument))
            {
                // The trailing separator is added only together with the Assign entry, so no
                // doubled separator appears when the entry is left out.
                _contextMenuItems.Add(new ContextMenuItem { Name = LocalizedStrings.AssignToConnectedProject, Parameter = Object, ItemCommand = new ObservableCommand(AssignConnectedProjectCmdCanExecute, AssignConnectedProjectCmdExecute, Object, CommandId.AssingnConnectedProject) });
                _contextMenuItems.Add(ContextMenuItem.Separator);
            }

            _contextMenuItems.Add(new ContextMenuItem { Name = LocalizedStrings.ProjectNodeViewModel_UpdateContextMenu_Associate_to_current_document___, Parameter = Object, ItemCommand = new ObservableCommand(AssocToCurrentDocumentCmdCanExecute, AssocToCurrentDocumentCmdExecute, Object, CommandId.Associate) });

            _contextMenuItems.Add(new ContextMenuItem { Name = LocalizedStrings.ProjectNodeViewModel_UpdateContextMenu_Save_As___, Parameter = Object, ItemCommand = new ObservableCommand(SaveAsCmdCanExecute, SaveAsCmdExecute, Object, CommandId.SaveAs) });

            // Unlock and Delete act on the server copy of the project. They are added only for a
            // ProjectShareDocument, the same type their CanExecute methods test and their Execute
            // methods cast to.
            if (_ph.ProjectDocument.Document is ProjectShareDocument)
            {
                _contextMenuItems.Add(ContextMenuItem.Separator);
                _contextMenuItems.Add(new ContextMenuItem { Name = LocalizedStrings.Unlock, Parameter = Object, ItemCommand = new ObservableCommand(UnlockCmdCanExecute, UnlockCmdExecute, Object, CommandId.Unlock) });
                _contextMenuItems.Add(new ContextMenuItem { Name = LocalizedStrings.DeleteProject, Parameter = Object, ItemCommand = new ObservableCommand(DeleteProjectCmdCanExecute, DeleteProjectCmdExecute, Object, CommandId.Delete) });
            }

            _contextMenuItems.Add(ContextMenuItem.Separator);

            // Close hands the project to the project browser view model; see CloseCmdExecute.
            _contextMenuItems.Add(new ContextMenuItem
            {
                Name = LocalizedStrings.ProjectNodeViewModel_UpdateContextMenu_Close,
                Parameter = Object,
                ItemCommand = new ObservableCommand(CloseCmdCanExecute, CloseCmdExecute, Object, CommandId.Properties)
            });

            _contextMenuItems.Add(ContextMenuItem.Separator);

            // The Properties entry is wired to RenameCmdCanExecute and RenameCmdExecute, which are
            // inherited from the base class, not defined here.
            _contextMenuItems.Add(new ContextMenuItem
            {
                Name = LocalizedStrings.ItemNodeViewModel_UpdateContextMenu_Properties___,
                Parameter = Object,
                ItemCommand = new ObservableCommand(RenameCmdCanExecute, RenameCmdExecute, Object, CommandId.Properties)
            });

            // The base call comes last, once _contextMenuItems holds every entry added above.
            base.UpdateContextMenu();
        }

        /// <summary>
        /// Creates one project folder of the given role. It locks the project, optionally runs a
        /// repository browse step, shows the folder editor, and commits only when the editor
        /// returns true. On any early return the project and the tree are left unchanged. The
        /// default role, WorkingFolder, skips the repository step entirely.
        /// </summary>
        public void CreateFolder(FolderRole role = FolderRole.WorkingFolder, RepositoryType? repositoryWhere = null)
        {
            using (new ScopesLogger())
            {
                // The using block disposes the locker on every return path below, including the
                // error and cancel returns.
                using (ProjectLocker pl = new ProjectLocker(_ph.ProjectDocument))
                {
                    // If the lock cannot be taken, the user sees an error and nothing is created.
                    if (!pl.Locked)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_CreateFolderCmdExecute_Cannot_lock_project, LocalizedStrings.ProjectNodeViewModel_CreateFolderCmdExecute_Create_Folder, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                    // The folder is created before the editor so that the view model edits this
                    // same instance. It is attached to the project only after the dialog is
                    // accepted.
                    ProjectFolder folder = new ProjectFolder() { FolderRole = role, Project = _ph.ProjectDocument.Project };
                    FolderEditorViewModel fvm = new FolderEditorViewModel()
                    {
                        Project = _ph.ProjectDocument.Project,
                        ProjectDocument = _ph.ProjectDocument,
                        Folder = folder,
                        ParameterProvider = _ph.ParameterProvider,
                    };

                    // Set the default repository depending on the presentation settings.
                    if (role != FolderRole.WorkingFolder && role != FolderRole.Working)
                    {
                        // An explicit repository wins; otherwise the document's hosting decides.
                        // For example, a top-level "Add Publish Location" passes null, so a hosted
                        // document gets PW and any other document gets CONNECT. The file-system
                        // entry always passes Local.
                        RepositoryType rep = repositoryWhere ?? (_ph.ProjectDocument.IsProjectWiseHosted ? RepositoryType.PW : RepositoryType.CONNECT);
                        fvm.Location = rep;
                        if (rep == RepositoryType.PW)
                        {
                            // The browse step runs before the editor window opens. If it leaves
                            // the folder unmapped, the method returns without showing the editor
                            // or adding anything.
                            fvm.BrowsePwCmdExecute(null);
                            if (!fvm.IsPWMapped)
                                return;
                        }
                        else if (rep == RepositoryType.CONNECT)
                        {
                            // Same rule for CONNECT: without a ProjectShare mapping the creation
                            // stops here.
                            fvm.BrowseConnectCmdExecute(null);
                            if (!fvm.IsProjectShareMapped)
                                return;
                        }
                        else if (rep == RepositoryType.Local)
                        {
                            // Same rule for a local path: if IsMapped is false, the creation
                            // stops.
                            fvm.BrowseLocalCmdExecute(null);
                            if (!fvm.IsMapped)
                                return;
                        }
                    }

                    // Only the Working role gets a preset name. The user can still change it in
                    // the editor.
                    if (role == FolderRole.Working)
                        folder.Name = "Work in progress";

                    FolderEditorWindow fw = new FolderEditorWindow
                    {
                        Title = LocalizedStrings.ProjectNodeViewModel_CreateFolderCmdExecute_Create_Folder,
                        DataContext = fvm
                    };
                    // ShowDialog returns a nullable bool, and only an explicit true commits. Both
                    // false and null leave the folder discarded.
                    bool? ret = fw.ShowDialog();
                    if (ret == true && ret.HasValue)
                    {
                        // The feature is tracked only on an accepted creation, not on a cancel.
                        _ph.ProjectDocManager.TrackFeature(FeatureTrackingIds.CreateLocation);
                        Project.Add(folder);
                        // Inserting at Count - 2 keeps the two mapping nodes last. For example,
                        // with three folder nodes plus the two mapping nodes, Count is 5, so the
                        // new folder goes to index 3, right after the existing folders.
                        _children.Insert(_children.Count - 2, new FolderNodeViewModel(this, folder, _ph));
                        // NeedUpdate is set only on this success path, so the locker is told about
                        // a change only when the project was actually modified.
                        pl.NeedUpdate = true;
                        // Raised by name so bindings on Children refresh after the insert.
                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
                    }
                }
            }
        }

        /// <summary>
        /// Uses CreateFolder's default role, WorkingFolder, which skips the repository browse step.
        /// </summary>
        public void CreateFolderCmdExecute(object parameter)
        {
            CreateFolder();
        }

        /// <summary>
        /// Close is always enabled.
        /// </summary>
        public bool CloseCmdCanExecute(object parameter)
        {
            return true;
        }



        /// <summary>
        /// The Working role also skips repository browsing, and it presets the folder name.
        /// </summary>
        public void CreateWorkingFolderCmdExecute(object parameter)
        {
            CreateFolder(FolderRole.Working);
        }

        public bool CreateWorkingFolderCmdCanExecute(object parameter)
        {
            return true;
        }



        /// <summary>
        /// No repository is passed, so CreateFolder chooses PW for hosted documents and CONNECT
        /// otherwise.
        /// </summary>
        public void CreateContentFolderCmdExecute(object parameter)
        {
            CreateFolder(FolderRole.Content);
        }

        /// <summary>
        /// Always enabled. The project lock is checked only when the command runs, inside
        /// CreateFolder.
        /// </summary>
        public bool CreateContentFolderCmdCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Forces the PW browse step regardless of how the document is hosted.
        /// </summary>
        public void CreatePwContentFolderCmdExecute(object parameter)
        {
            CreateFolder(FolderRole.Content, RepositoryType.PW);
        }

        public bool CreatePwContentFolderCmdCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Forces the CONNECT browse step; the matching menu entry is visible only for associated
        /// projects.
        /// </summary>
        public void CreateShareContentFolderCmdExecute(object parameter)
        {
            CreateFolder(FolderRole.Content, RepositoryType.CONNECT);
        }

        public bool CreateShareContentFolderCmdCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Forces the local browse step.
        /// </summary>
        public void CreateLocalContentFolderCmdExecute(object parameter)
        {
            CreateFolder(FolderRole.Content, RepositoryType.Local);
        }

        public bool CreateLocalContentFolderCmdCanExecute(object parameter)
        {
            return true;
        }



        /// <summary>
        /// Publish variants follow the same pattern as the content ones: no repository here, and
        /// PW, CONNECT or Local in the next three.
        /// </summary>
        public void CreatePublishFolderCmdExecute(object parameter)
        {
            CreateFolder(FolderRole.PublishFolder);
        }

        public bool CreatePublishFolderCmdCanExecute(object parameter)
        {
            return true;
        }

        public void CreatePwPublishFolderCmdExecute(object parameter)
        {
            CreateFolder(FolderRole.PublishFolder, RepositoryType.PW);
        }

        public bool CreatePwPublishFolderCmdCanExecute(object parameter)
        {
            return true;
        }

        public void CreateSharePublishFolderCmdExecute(object parameter)
        {
            CreateFolder(FolderRole.PublishFolder, RepositoryType.CONNECT);
        }

        public bool CreateSharePublishFolderCmdCanExecute(object parameter)
        {
            return true;
        }

        public void CreateLocalPublishFolderCmdExecute(object parameter)
        {
            CreateFolder(FolderRole.PublishFolder, RepositoryType.Local);
        }

        public bool CreateLocalPublishFolderCmdCanExecute(object parameter)
        {
            return true;
        }


        /// <summary>
        /// Family publish locations use the PublishFamilies role with the same repository choices.
        /// </summary>
        public void CreateFamilyPublishFolderCmdExecute(object parameter)
        {
            CreateFolder(FolderRole.PublishFamilies);
        }

        public bool CreateFamilyPublishFolderCmdCanExecute(object parameter)
        {
            return true;
        }

        public void CreatePwFamilyPublishFolderCmdExecute(object parameter)
        {
            CreateFolder(FolderRole.PublishFamilies, RepositoryType.PW);
        }

        public bool CreatePwFamilyPublishFolderCmdCanExecute(object parameter)
        {
            return true;
        }

        public void CreateShareFamilyPublishFolderCmdExecute(object parameter)
        {
            CreateFolder(FolderRole.PublishFamilies, RepositoryType.CONNECT);
        }

        public bool CreateShareFamilyPublishFolderCmdCanExecute(object parameter)
        {
            return true;
        }

        public void CreateLocalFamilyPublishFolderCmdExecute(object parameter)
        {
            CreateFolder(FolderRole.PublishFamilies, RepositoryType.Local);
        }

        public bool CreateLocalFamilyPublishFolderCmdCanExecute(object parameter)
        {
            return true;
        }



        /// <summary>
        /// eTransmit locations use the ETransmitFolder role with the same repository choices.
        /// </summary>
        public void CreateETransmitFolderCmdExecute(object parameter)
        {
            CreateFolder(FolderRole.ETransmitFolder);
        }

        public bool CreateETransmitFolderCmdCanExecute(object parameter)
        {
            return true;
        }

        public void CreatePwETransmitFolderCmdExecute(object parameter)
        {
            CreateFolder(FolderRole.ETransmitFolder, RepositoryType.PW);
        }

        public bool CreatePwETransmitFolderCmdCanExecute(object parameter)
        {
            return true;
        }

        public void CreateShareETransmitFolderCmdExecute(object parameter)
        {
            CreateFolder(FolderRole.ETransmitFolder, RepositoryType.CONNECT);
        }

        public bool CreateShareETransmitFolderCmdCanExecute(object parameter)
        {
            return true;
        }

        public void CreateLocalETransmitFolderCmdExecute(object parameter)
        {
            CreateFolder(FolderRole.ETransmitFolder, RepositoryType.Local);
        }

        public bool CreateLocalETransmitFolderCmdCanExecute(object parameter)
        {
            return true;
        }


        /// <summary>
        /// The close is delegated to the browser view model with this node's Project.
        /// </summary>
        public void CloseCmdExecute(object parameter)
        {
            _ph.ProjectBrowserViewModel.CloseCmdExecute(Project);
        }

        public bool CreateFolderCmdCanExecute(object parameter)
        {
            return true;
        }

        public void AssocToCurrentDocumentCmdExecute(object parameter)
        {
        }

        public bool AssocToCurrentDocumentCmdCanExecute(object parameter)
        {
            return true;
        }

        /// <summary>
        /// Links the project to a connected project chosen by the user. This is refused when any
        /// folder mapping or item document already lives in a CONNECT repository, and that check is
        /// repeated after the chooser returns. On success the id and name are stored under the
        /// project lock, and the menu is rebuilt.
        /// </summary>
        public void AssignConnectedProjectCmdExecute(object parameter)
        {
            // Processes pending Windows Forms messages before the lock is taken and the chooser
            // dialog opens.
            System.Windows.Forms.Application.DoEvents();

            using (new ScopesLogger())
            {
                // The current id and name are the starting values handed to the chooser by ref.
                string id = Project.ConnectProjectId;
                string name = Project.ConnectProjectName;

                // Check do we have any CONNECT hosted folders or documents in the project. UI should not let us to make such association.
                if (Project.Folders.Any(f => f.MappedRepositoryFolder != null && f.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.CONNECT) ||
                    Project.ItemsFlat.Any(i => i.Document != null && i.Document.Repository.RepositoryType == RepositoryType.CONNECT))
                {
                    // This first check runs before locking, so a blocked association fails fast
                    // without taking the lock.
                    Ump.Provider.MsgBox(LocalizedStrings.AssociationCannotBeChangedBecauseofPsBinding, LocalizedStrings.AssociateProject, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                // Any CONNECT-hosted content makes the association unchangeable; only after
                // passing that check is the lock taken.
                using (ProjectLocker pl = new ProjectLocker(_ph.ProjectDocument))
                {
                    if (!pl.Locked)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_Cannot_lock_project, LocalizedStrings.AssociateProject, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                    // ChooseProject receives id and name by ref. The values stored below are
                    // whatever the chooser left in them after returning true. A false return
                    // changes nothing.
                    if (ConnectClient.ConnectClient.Instance.ChooseProject(LocalizedStrings.SelectProjectToAssociate, 0, ref id, ref name))
                    {
                        // Refresh state because user might have changed the docs in the project.
                        if (Project.Folders.Any(f => f.MappedRepositoryFolder != null && f.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.CONNECT) ||
                            Project.ItemsFlat.Any(i => i.Document != null && i.Document.Repository.RepositoryType == RepositoryType.CONNECT))
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_CreateFolderCmdExecute_Cannot_lock_project, LocalizedStrings.AssociateProject, MessageBoxButton.OK, MessageBoxImage.Error);
                            return;
                        }

                        // Written through the locked document's project. The Project property on
                        // this node reads the same object, as long as Object is that project.
                        _ph.ProjectDocument.Project.ConnectProjectId = id;
                        _ph.ProjectDocument.Project.ConnectProjectName = name;
                        // Set before the refresh calls, so the locker still records the change
                        // even if the notifications below throw.
                        pl.NeedUpdate = true;

                        // Any failure while notifying is only logged. The new id and name stay
                        // assigned.
                        try
                        {
                            _ph.RaiseCurrentObjectUpdated(Object);
                            ConnectClient.ConnectClient.Instance.RaiseSignInStatusChanged(true);
                            UpdateContextMenu(); // Update the menu as disabled item could appear or disappear.
                        }
                        catch
                        {
                            Ump.Provider.WriteError("Cannot update connected project", false);
                        }

                    }
                }
            }
        }

        /// <summary>
        /// Enabled only for hosted documents that have no folder mapped to CONNECT. Item documents
        /// are checked only when the command runs, not here.
        /// </summary>
        public bool AssignConnectedProjectCmdCanExecute(object parameter)
        {
            if (!_ph.ProjectDocument.IsProjectWiseHosted)
                return false;

            return !Project.Folders.Any(f => f.MappedRepositoryFolder != null && f.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.CONNECT);

        }

        /// <summary>
        /// Saves the project to a new document chosen in a DMS save dialog, then opens that copy
        /// and makes it the current project. A cancel does nothing; an Error result or a failure
        /// while reopening shows a message.
        /// </summary>
        public void SaveAsCmdExecute(object parameter)
        {
            using (new ScopesLogger())
            {
                // The format is derived from the extension, and its description is replaced with
                // the localized project label.
                SaveFormat fmt = SaveFormat.FromExtension(".PwdiProj");
                fmt.Description = LocalizedStrings.Project;

                SaveDocumentDialog sd = new SaveDocumentDialog(PwdiProjectPresentationDms.Dms.Provider);
                // Local saving and data-source switching are both turned off, so the user can
                // choose only within the current data source.
                sd.AllowLocal = false;
                sd.AllowDSSwitch = false;
                sd.DefaultFormat = fmt;
                sd.Name = Project.Name;
                // The folder is preset only when the current document converts to a DMS document.
                // Otherwise the dialog opens with its own default folder.
                sd.OriginalDocument = _ph.ProjectDocument.Document.AsDmsDocument();
                if (_ph.ProjectDocument.Document.AsDmsDocument() != null)
                    sd.Folder = _ph.ProjectDocument.Document.AsDmsDocument().Folder;
                DmsDialogResult ret = sd.ShowDialog();
                if (ret == DmsDialogResult.OK)
                {
                    // This call is outside the try below, so only failures while reopening the
                    // copy show the save error message.
                    _ph.ProjectDocument.Project.SaveAs(sd.SavedDocument.ApplicationFilePath);
                    try
                    {
                        // The saved DMS document is wrapped in a new ProjectDocument, loaded, and
                        // renamed after its file.
                        ProjectDocument pd = new ProjectDocument(new PwProjectDocument(sd.SavedDocument));
                        pd.Project.Load();
                        // For example, a saved path ending in "Site A.PwdiProj" gives the project
                        // name "Site A".
                        pd.Project.Name = System.IO.Path.GetFileNameWithoutExtension(sd.SavedDocument.ApplicationFilePath);
                        pd.EndUpdate(true, true);
                        // The new document replaces the current selection and is passed the
                        // browser's recent-list view model.
                        _ph.ProjectDocManager.SelectProject(pd, _ph.ProjectBrowserViewModel.RecentListViewModel);
                    }
                    catch
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_SaveAsCmdExecute_Failed_to_save_the_project,
                            LocalizedStrings.ProjectNodeViewModel_SaveAsCmdExecute_Save_As, MessageBoxButton.OK,
                            MessageBoxImage.Error);
                    }
                }
                else if (ret == DmsDialogResult.Error)
                {
                    // A DMS error result gets the same message as a failed reopen. A cancel falls
                    // through silently.
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_SaveAsCmdExecute_Failed_to_save_the_project, LocalizedStrings.ProjectNodeViewModel_SaveAsCmdExecute_Save_As, MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }
        }

        public bool SaveAsCmdCanExecute(object parameter)
        {
            return true;
        }





        /// <summary>
        /// Built lazily on first read: one FolderNodeViewModel per project folder, in
        /// Project.Folders order, followed by the two mapping nodes. CreateFolder relies on this
        /// layout when it inserts before the last two nodes.
        /// </summary>
        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                if (_children == null)
                {
                    _children = new ObservableCollection<BaseTreeNodeVm>();
                    foreach (var f in Project.Folders)
                        _children.Add(new FolderNodeViewModel(this, f, _ph));

                    // These two nodes are not project folders, so the folder update in
                    // UpdateChildren is not given them.
                    _children.Add(new EnviromentMappingsNodeViewModel(this, _ph));
                    _children.Add(new ProjectMappingsNodeViewModel(this, _ph));
                }

                return _children;
            }
        }

        /// <summary>
        /// Only the folder nodes are reconciled, against Project.Folders; the generic base method
        /// does the matching.
        /// </summary>
        public override void UpdateChildren(Dictionary<Guid, NamedObject> actualObjects)
        {
            UpdateChildren<FolderNodeViewModel, ProjectFolder>(actualObjects, Project.Folders);
        }





        /// <summary>
        /// A new window is created on each read. Its title carries the project name, and it binds
        /// directly to the Project model.
        /// </summary>
        protected override Window EditorDialog => new ProjectPropertiesWindow { Title = string.Format(LocalizedStrings.ProjectNodeViewModel_EditorDialog_Project___0___Properties, Project.Name), DataContext = Project };

        /// <summary>
        /// The document path is returned only while the document is connected; otherwise the result
        /// is an empty string.
        /// </summary>
        public string Moniker
        {
            get
            {
                if (_ph.ProjectDocument.IsConnected)
                    return _ph.ProjectDocument.DocumentPath;
                return "";
            }
        }

        /// <summary>
        /// True only for server-hosted ProjectShareDocument projects, matching the condition that
        /// adds the Unlock entry.
        /// </summary>
        public bool UnlockCmdCanExecute(object parameter)
        {
            return _ph.ProjectDocument.Document is ProjectShareDocument;
        }

        /// <summary>
        /// Releases the server lock on the project after confirmation. The confirmation names the
        /// project, whether the current user or another user last modified the file, and when. The
        /// outcome is reported from the HTTP status returned by Free.
        /// </summary>
        public void UnlockCmdExecute(object parameter)
        {
            ProjectShareDocument psd = _ph.ProjectDocument.Document as ProjectShareDocument;
            // This reads the document cast from the Document property, the same type tested by
            // UnlockCmdCanExecute and by the menu condition.
            if (!psd.LockedOnServer)
            {
                Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_The_project_is_not_locked_,
                    LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_Project_unlock, MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }

            try
            {
                // Without file information there is no modifier or time to show, so the unlock
                // stops with an error.
                IFileInformation fi = psd.FileInfo;
                if (fi == null)
                {
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_Failed_to_unlock_the_project_,
                        LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_Project_unlock, MessageBoxButton.OK, MessageBoxImage.Error);
                    return;
                }

                // If the timestamp parses, it is shown in DateTime's default string form;
                // otherwise the raw server text is shown unchanged.
                DateTime ds;
                string modTime = fi.ModifiedTimeStamp;
                if (DateTime.TryParse(fi.ModifiedTimeStamp, out ds))
                    modTime = ds.ToString();

                // The modifier id is compared with the signed-in user to choose between the "You"
                // and "OtherUser" labels.
                if (Ump.Provider.MsgBox(string.Format(LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_, _ph.ProjectDocument.Project.ConnectProjectName,
                        ConnectClient.ConnectClient.Instance.IsCurrentUserId(fi.ModifiedBy) ? LocalizedStrings.You : LocalizedStrings.OtherUser,
                        modTime), LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_Project_unlock, MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                {
                    // Only HttpStatusCode.OK counts as success. Any other status is turned into
                    // readable text by ErrorUtils and appended after a line break.
                    var ret = psd.Free();
                    if (ret == System.Net.HttpStatusCode.OK)
                        Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_The_project_is_not_unlocked_, LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_Project_unlock, MessageBoxButton.OK, MessageBoxImage.Information);
                    else
                        Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_Failed_to_unlock_the_project_ +
                                            "\n" + ErrorUtils.ToErrorDescription(ret, LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_Project),
                            LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_Project_unlock, MessageBoxButton.OK, MessageBoxImage.Error);
                }
            }
            catch
            {
                // Any exception from the file information, the prompts or Free ends in the same
                // generic failure message.
                Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_Failed_to_unlock_the_project_,
                    LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_Project_unlock, MessageBoxButton.OK, MessageBoxImage.Error);
            }

        }

        /// <summary>
        /// Same test as UnlockCmdCanExecute: only ProjectShareDocument projects can be deleted.
        /// </summary>
        public bool DeleteProjectCmdCanExecute(object parameter)
        {
            return _ph.ProjectDocument.Document is ProjectShareDocument;
        }

        /// <summary>
        /// Deletes the server copy after confirmation, and closes the current project only when the
        /// server returns OK.
        /// </summary>
        public void DeleteProjectCmdExecute(object parameter)
        {
            ProjectShareDocument psd = _ph.ProjectDocument.Document as ProjectShareDocument;
            // This guards both a document of another type and a project no longer present on the
            // server, before the user is asked.
            if (psd == null || !psd.Exists)
            {
                Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_DeleteProjectCmdExecute_The_project_is_not_exist_,
                    LocalizedStrings.ProjectNodeViewModel_DeleteProjectCmdExecute_Delete_project, MessageBoxButton.OK, MessageBoxImage.Error);
                return;
            }

            if (Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_DeleteProjectCmdExecute_,
                LocalizedStrings.ProjectNodeViewModel_DeleteProjectCmdExecute_Delete_project, MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                // Delete reports its outcome as an HTTP status; no exception handling surrounds it
                // here.
                var ret = psd.Delete();
                if (ret == System.Net.HttpStatusCode.OK)
                {
                    // The project is closed before the confirmation message, so the deleted
                    // project is no longer open when the user sees it.
                    _ph.ProjectDocManager.CloseCurrentProject();
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_DeleteProjectCmdExecute_The_project_is_deleted_, LocalizedStrings.ProjectNodeViewModel_DeleteProjectCmdExecute_Delete_project, MessageBoxButton.OK, MessageBoxImage.Information);
                }
                else
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_DeleteProjectCmdExecute_Failed_to_delete_the_project_ +
                                        "\n" + ErrorUtils.ToErrorDescription(ret, LocalizedStrings.ProjectNodeViewModel_DeleteProjectCmdExecute_Project), LocalizedStrings.ProjectNodeViewModel_DeleteProjectCmdExecute_Delete_project,
                        MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }
    }
}
