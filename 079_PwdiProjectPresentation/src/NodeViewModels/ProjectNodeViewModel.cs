/*
 * Drives the tree node that stands for an open project in the project browser: it builds the
 * node's context menu and lists the project's folders as children, followed by two mapping nodes.
 * Folder creation, folder synchronisation, Connect association and Save As each take a project
 * lock, change the shared project through the project holder `_ph`, and set the locker's
 * `NeedUpdate` only once the change has gone through. Synchronise commands gather folders with the
 * recursive `CollectTopLevelFoldersIn` and call each folder node's own synchronise command. Unlock
 * and Delete work only on a `ProjectShareDocument`, and the menu shows them only for that document
 * type.
 */
namespace PwdiProjectPresentation.NodeViewModels {
    using DmsApi;
    using DmsApi.Dialogs;
    using PwdiProject;
    using PwdiProjectPresentation.ConnectClient;
    using PwdiProjectPresentation.Editors;
    using PwdiProjectPresentation.FeatureTracking;
    using PwdiProjectPresentation.Messages;
    using PwdiProjectPresentation.ProjectPresentation;
    using PwdiProjectPresentation.ProjectShare;
    using PwdiProjectPresentation.ProjectStorage;
    using PwdiProjectPresentation.Utils;
    using ProjectWise.Integrations.Common.Utils;
    using System;
    using System.Collections.Generic;
    using System.Linq;
    using System.Net;
    using System.Windows;

    public class ProjectNodeViewModel : BaseTreeNodeWithCommandsVm {
        /// <summary>
        /// Typed view of the base node's `Object`; the `as` cast yields null when the bound object
        /// is not a `Project`.
        /// </summary>
        private Project Project => Object as Project;

        public ProjectNodeViewModel(BaseTreeNodeWithCommandsVm parent, Project p, IProjectHolder ph)
            : base(parent, p, ph) {
            // Pack URI of the tree icon, resolved inside the `PwdiProjectPresentation` assembly.
            Image = "/PwdiProjectPresentation;component/Images/project.png";
            // The list must exist before `AddContextMenuItems` runs, because that method reads its
            // `Count` and appends to it.
            _contextMenuItems = new List<ContextMenuItem>();
            AddContextMenuItems();
        }

        /// <summary>
        /// Rebuilds the whole context menu from scratch, so it can run again after the project
        /// changes. Each entry pairs a can-execute and an execute method of this class with
        /// `Object` as the command parameter. Visibility of the Share sub-entries is read from
        /// `Project.IsAssociatedWithConnect()` only while the menu is built, so the menu must be
        /// rebuilt after the association changes.
        /// </summary>
        private void AddContextMenuItems() {
            // Clearing first keeps repeat rebuilds from appending a second copy of every entry.
            if (_contextMenuItems.Count != 0)
                _contextMenuItems.Clear();

            // Plain folder with no role; `CreateFolder` skips the repository browse step for this
            // role.
            _contextMenuItems.Add(new ContextMenuItem() {
                Name = LocalizedStrings.ProjectNodeViewModel_UpdateContextMenu_Create_Folder___,
                Parameter = Object,
                ItemCommand = new ObservableCommand(CreateFolderCmdCanExecute, CreateFolderCmdExecute, Object, CommandId.CreateFolder),
            });

            _contextMenuItems.Add(new ContextMenuItem() {
                Name = LocalizedStrings.ProjectNodeViewModel_UpdateContextMenu_Create_Working_Folder___,
                Parameter = Object,
                ItemCommand = new ObservableCommand(CreateWorkingFolderCmdCanExecute, CreateWorkingFolderCmdExecute, Object, CommandId.CreateFolder)
            });

            // Clicking the parent entry creates a content location in the default repository,
            // while the three sub-entries name the repository explicitly. The Publish, Family and
            // eTransmit groups below follow the same pattern.
            _contextMenuItems.Add(new ContextMenuItem() {
                Name = LocalizedStrings.ProjectNodeViewModel_UpdateContextMenu_Add_Content_Location___,
                Parameter = Object,
                ItemCommand = new ObservableCommand(CreateContentFolderCmdCanExecute, CreateContentFolderCmdExecute, Object, CommandId.CreateFolder),
                SubItems = new List<ContextMenuItem>() {
                    new ContextMenuItem() {
                        // Hidden unless the project is associated with a Connect project, because
                        // a Share location needs that association.
                        Name = LocalizedStrings.Share___,
                        IsVisible = Project.IsAssociatedWithConnect(),
                        Parameter = Object,
                        ItemCommand = new ObservableCommand(CreateShareContentFolderCmdCanExecute, CreateShareContentFolderCmdExecute, Object, CommandId.CreateFolder)
                    },
                    new ContextMenuItem() {
                        Name = LocalizedStrings.ProjectWise____,
                        Parameter = Object,
                        ItemCommand = new ObservableCommand(CreatePwContentFolderCmdCanExecute, CreatePwContentFolderCmdExecute, Object, CommandId.CreateFolder)
                    },
                    new ContextMenuItem() {
                        Name = LocalizedStrings.FileSystem___,
                        Parameter = Object,
                        ItemCommand = new ObservableCommand(CreateLocalContentFolderCmdCanExecute, CreateLocalContentFolderCmdExecute, Object, CommandId.CreateFolder)
                    },
                }
            });

            _contextMenuItems.Add(new ContextMenuItem() {
                Name = LocalizedStrings.ProjectNodeViewModel_UpdateContextMenu_Add_Publish_Location___,
                Parameter = Object,
                ItemCommand = new ObservableCommand(CreatePublishFolderCmdCanExecute, CreatePublishFolderCmdExecute, Object, CommandId.CreateFolder),
                SubItems = new List<ContextMenuItem>() {
                    new ContextMenuItem() {
                        Name = LocalizedStrings.Share___,
                        IsVisible = Project.IsAssociatedWithConnect(),
                        Parameter = Object,
                        ItemCommand = new ObservableCommand(CreateSharePublishFolderCmdCanExecute, CreateSharePublishFolderCmdExecute, Object, CommandId.CreateFolder)
                    },
                    new ContextMenuItem() {
                        Name = LocalizedStrings.ProjectWise____,
                        Parameter = Object,
                        ItemCommand = new ObservableCommand(CreatePwPublishFolderCmdCanExecute, CreatePwPublishFolderCmdExecute, Object, CommandId.CreateFolder)
                    },
                    new ContextMenuItem() {
                        Name = LocalizedStrings.FileSystem___,
                        Parameter = Object,
                        ItemCommand = new ObservableCommand(CreateLocalPublishFolderCmdCanExecute, CreateLocalPublishFolderCmdExecute, Object, CommandId.CreateFolder)
                    },
                }
            });

            _contextMenuItems.Add(new ContextMenuItem() {
                Name = LocalizedStrings.ProjectNodeViewModel_UpdateContextMenu_Add_Family_Location___,
                Parameter = Object,
                ItemCommand = new ObservableCommand(CreateFamilyPublishFolderCmdCanExecute, CreateFamilyPublishFolderCmdExecute, Object, CommandId.CreateFolder),
                SubItems = new List<ContextMenuItem>() {
                    new ContextMenuItem() {
                        Name = LocalizedStrings.Share___,
                        IsVisible = Project.IsAssociatedWithConnect(),
                        Parameter = Object,
                        ItemCommand = new ObservableCommand(CreateShareFamilyPublishFolderCmdCanExecute, CreateShareFamilyPublishFolderCmdExecute, Object, CommandId.CreateFolder)
                    },
                    new ContextMenuItem() {
                        Name = LocalizedStrings.ProjectWise____,
                        Parameter = Object,
                        ItemCommand = new ObservableCommand(CreatePwFamilyPublishFolderCmdCanExecute, CreatePwFamilyPublishFolderCmdExecute, Object, CommandId.CreateFolder)
                    },
                    new ContextMenuItem() {
                        Name = LocalizedStrings.FileSystem___,
                        Parameter = Object,
                        ItemCommand = new ObservableCommand(CreateLocalFamilyPublishFolderCmdCanExecute, CreateLocalFamilyPublishFolderCmdExecute, Object, CommandId.CreateFolder)
                    },
                }
            });

            _contextMenuItems.Add(new ContextMenuItem() {
                Name = LocalizedStrings.ProjectNodeViewModel_UpdateContextMenu_Add_eTransmit_Location___,
                Parameter = Object,
                ItemCommand = new ObservableCommand(CreateETransmitFolderCmdCanExecute, CreateETransmitFolderCmdExecute, Object, CommandId.CreateFolder),
                SubItems = new List<ContextMenuItem>() {
                    new ContextMenuItem() {
                        Name = LocalizedStrings.Share___,
                        IsVisible = Project.IsAssociatedWithConnect(),
                        Parameter = Object,
                        ItemCommand = new ObservableCommand(CreateShareETransmitFolderCmdCanExecute, CreateShareETransmitFolderCmdExecute, Object, CommandId.CreateFolder)
                    },
                    new ContextMenuItem() {
                        Name = LocalizedStrings.ProjectWise____,
                        Parameter = Object,
                        ItemCommand = new ObservableCommand(CreatePwETransmitFolderCmdCanExecute, CreatePwETransmitFolderCmdExecute, Object, CommandId.CreateFolder)
                    },
                    new ContextMenuItem() {
                        Name = LocalizedStrings.FileSystem___,
                        Parameter = Object,
                        ItemCommand = new ObservableCommand(CreateLocalETransmitFolderCmdCanExecute, CreateLocalETransmitFolderCmdExecute, Object, CommandId.CreateFolder)
                    },
                }
            });

            _contextMenuItems.Add(ContextMenuItem.Separator);

            // Connect assignment is offered only for documents that are not
            // `ProjectShareDocument`; the Unlock and Delete entries further down take the opposite
            // case.
            if (!(_ph.ProjectDocument.Document is ProjectShareDocument)) {
                _contextMenuItems.Add(new ContextMenuItem() {
                    Name = LocalizedStrings.AssignToConnectedProject,
                    Parameter = Object,
                    ItemCommand = new ObservableCommand(AssignConnectedProjectCmdCanExecute, AssignConnectedProjectCmdExecute, Object, CommandId.AssingnConnectedProject),
                });

                _contextMenuItems.Add(ContextMenuItem.Separator);
            }

            // The parent Synchronise entry runs the same "All" command as its first sub-entry.
            _contextMenuItems.Add(new ContextMenuItem() {
                Name = LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise,
                Parameter = Object,
                ItemCommand = new ObservableCommand(SynchoniseAllFoldersCmdCanExecute, SynchoniseAllFoldersCmdExecute, Object, CommandId.Synchronise),
                SubItems = new List<ContextMenuItem>() {
                    new ContextMenuItem() {
                        Name = LocalizedStrings.All___,
                        Parameter = Object,
                        ItemCommand = new ObservableCommand(SynchoniseAllFoldersCmdCanExecute, SynchoniseAllFoldersCmdExecute, Object, CommandId.Synchronise)
                    },
                    new ContextMenuItem() {
                        Name = LocalizedStrings.Share___,
                        IsVisible = Project.IsAssociatedWithConnect(),
                        Parameter = Object,
                        ItemCommand = new ObservableCommand(SynchoniseShareFoldersCmdCanExecute, SynchoniseShareFoldersCmdExecute, Object, CommandId.Synchronise)
                    },
                    new ContextMenuItem() {
                        Name = LocalizedStrings.ProjectWise____,
                        Parameter = Object,
                        ItemCommand = new ObservableCommand(SynchonisePWFoldersCmdCanExecute, SynchonisePWFoldersCmdExecute, Object, CommandId.Synchronise)
                    },
                    new ContextMenuItem() {
                        Name = LocalizedStrings.FileSystem___,
                        Parameter = Object,
                        ItemCommand = new ObservableCommand(SynchoniseFileSystemFoldersCmdCanExecute, SynchoniseFileSystemFoldersCmdExecute, Object, CommandId.Synchronise)
                    },
                }
            });

            // Bound to `AssocToCurrentDocumentCmdExecute`, whose body is empty, so choosing this
            // entry has no effect.
            _contextMenuItems.Add(new ContextMenuItem() {
                Name = LocalizedStrings.ProjectNodeViewModel_UpdateContextMenu_Associate_to_current_document___,
                Parameter = Object,
                ItemCommand = new ObservableCommand(AssocToCurrentDocumentCmdCanExecute, AssocToCurrentDocumentCmdExecute, Object, CommandId.Associate)
            });

            _contextMenuItems.Add(new ContextMenuItem() {
                Name = LocalizedStrings.ProjectNodeViewModel_UpdateContextMenu_Save_As___,
                Parameter = Object,
                ItemCommand = new ObservableCommand(SaveAsCmdCanExecute, SaveAsCmdExecute, Object, CommandId.SaveAs)
            });

            // Unlock and Delete both act on the server copy of a `ProjectShareDocument`, so they
            // appear only for that document type.
            if (_ph.ProjectDocument.Document is ProjectShareDocument) {
                _contextMenuItems.Add(ContextMenuItem.Separator);

                _contextMenuItems.Add(new ContextMenuItem() {
                    Name = LocalizedStrings.Unlock,
                    Parameter = Object,
                    ItemCommand = new ObservableCommand(UnlockCmdCanExecute, UnlockCmdExecute, Object, CommandId.Unlock),
                });

                _contextMenuItems.Add(new ContextMenuItem() {
                    Name = LocalizedStrings.DeleteProject,
                    Parameter = Object,
                    ItemCommand = new ObservableCommand(DeleteProjectCmdCanExecute, DeleteProjectCmdExecute, Object, CommandId.Delete),
                });
            }

            _contextMenuItems.Add(ContextMenuItem.Separator);

            _contextMenuItems.Add(new ContextMenuItem() {
                Name = LocalizedStrings.ProjectNodeViewModel_UpdateContextMenu_Close,
                Parameter = Object,
                ItemCommand = new ObservableCommand(CloseCmdCanExecute, CloseCmdExecute, Object, CommandId.Properties)
            });

            _contextMenuItems.Add(ContextMenuItem.Separator);

            // The Properties entry reuses the base class's
            // `RenameCmdExecute`/`RenameCmdCanExecute` pair.
            _contextMenuItems.Add(new ContextMenuItem() {
                Name = LocalizedStrings.ItemNodeViewModel_UpdateContextMenu_Properties___,
                Parameter = Object,
                ItemCommand = new ObservableCommand(RenameCmdCanExecute, RenameCmdExecute, Object, CommandId.Properties)
            });

            // Hands the finished list to the base class once every entry has been added.
            base.UpdateContextMenu();
        }

        /// <summary>
        /// Called by the base class and also after a Connect association, so the Share sub-entries
        /// pick up the new visibility.
        /// </summary>
        protected override void UpdateContextMenu() {
            AddContextMenuItems();
        }

        /// <summary>
        /// Walks the node tree recursively. At each level it keeps folder nodes that match the
        /// repository filter, or every folder node when the filter is null, and it descends only
        /// into folders whose role is `Undefined`. Role folders such as publish or eTransmit
        /// locations are returned but not searched further. Example with the PW filter: root holds
        /// A (Undefined, unmapped) containing B (PW-mapped publish folder), plus C (PW-mapped). The
        /// result is B, then C. A itself is left out because it is unmapped. The query is lazy and
        /// runs again on every enumeration.
        /// </summary>
        private IEnumerable<BaseTreeNodeVm> CollectTopLevelFoldersIn(IEnumerable<BaseTreeNodeVm> _root, RepositoryType? repositoryWhere = null) {
            // An empty sequence ends the recursion and is returned as is.
            if (_root.FirstOrDefault() == null)
                return _root;

            // If the filter holds some other `RepositoryType`, this empty list stays the result
            // for the current level.
            IEnumerable<BaseTreeNodeVm> toRet = new List<BaseTreeNodeVm>();
            if (repositoryWhere != null) {
                if (repositoryWhere == RepositoryType.PW)
                    toRet = _root.Where(c => c.IsPwMapped && c is FolderNodeViewModel);

                if (repositoryWhere == RepositoryType.ProjectShare)
                    toRet = _root.Where(c => c.IsProjectShareMapped && c is FolderNodeViewModel);

                if (repositoryWhere == RepositoryType.Local)
                    toRet = _root.Where(c => c.IsLocalMapped && c is FolderNodeViewModel);
            }
            else
                toRet = _root.Where(c => c is FolderNodeViewModel);

            // Results from deeper levels come before those of the current level. The recursion
            // stops once no `Undefined` folder has children left to search.
            return CollectTopLevelFoldersIn(_root.Where(c => c is FolderNodeViewModel && (c as FolderNodeViewModel).FolderRole == FolderRole.Undefined).SelectMany(c => c.Children), repositoryWhere).Concat(toRet);
        }

        /// <summary>
        /// Synchronises every ProjectWise-mapped folder the collector finds. The steps are: check
        /// there is work to do, ask for confirmation, enter the browser's command state, take the
        /// project lock, sync each folder, then flag the update.
        /// </summary>
        public void SynchonisePWFoldersCmdExecute(object parameter) {
            // The extra `IsPwMapped` filter repeats the collector's filter, so only PW-mapped
            // folders reach the loop.
            IEnumerable<BaseTreeNodeVm> folders = CollectTopLevelFoldersIn(Children, RepositoryType.PW).Where(c => c.IsPwMapped);
            // The empty check ignores working folders, so a project whose only PW folders are
            // working folders gets the "no folders" message, even though the loop below would
            // include working folders.
            if (folders.Where(c => c is FolderNodeViewModel && (c as FolderNodeViewModel).FolderRole != FolderRole.WorkingFolder).Count() == 0) {
                Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_SynchoniseNoFolders, LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise, MessageBoxButton.OK, MessageBoxImage.Hand);
                return;
            }

            // The session id and checkbox text go to the message box provider along with the
            // question; the sync runs only on a Yes answer.
            if (Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_SynchonisePWFoldersQuestion, CmdSessionIds.ProjSyncMsgSessionId, LocalizedStrings.Synchronize_folders_session_ChkText, LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise, MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes) {
                // `InCommandState` wraps the whole operation in a `using`, so whatever state it
                // sets on the browser view model is released when the block ends, including on the
                // early return.
                using (new InCommandState(_ph.ProjectBrowserViewModel)) {
                    using (var locker = new ProjectLocker(_ph.ProjectDocument)) {
                        // If the lock fails, the method returns before `NeedUpdate` is set, so no
                        // project update is requested.
                        if (!locker.Locked) {
                            Ump.Provider.MsgBox(LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Cannot_lock_project, LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise, MessageBoxButton.OK, MessageBoxImage.Hand);
                            return;
                        }

                        // Each folder node runs its own synchronise command with the same
                        // parameter, in the order the collector produced: deeper folders first.
                        foreach (var node in folders)
                            (node as FolderNodeViewModel).SynchroniseCmdExecute(parameter);

                        locker.NeedUpdate = true;
                    }
                }
            }
        }

        public bool SynchonisePWFoldersCmdCanExecute(object parameter) {
            return true;
        }

        /// <summary>
        /// Same flow as the ProjectWise variant, restricted to folders mapped to the project share.
        /// </summary>
        public void SynchoniseShareFoldersCmdExecute(object parameter) {
            IEnumerable<BaseTreeNodeVm> folders = CollectTopLevelFoldersIn(Children, RepositoryType.ProjectShare).Where(c => c.IsProjectShareMapped);
            if (folders.Where(c => c is FolderNodeViewModel && (c as FolderNodeViewModel).FolderRole != FolderRole.WorkingFolder).Count() == 0) {
                Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_SynchoniseNoFolders, LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise, MessageBoxButton.OK, MessageBoxImage.Hand);
                return;
            }

            if (Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_SynchoniseShareFoldersQuestion, CmdSessionIds.ProjSyncMsgSessionId, LocalizedStrings.Synchronize_folders_session_ChkText, LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise, MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes) {
                using (new InCommandState(_ph.ProjectBrowserViewModel)) {
                    using (var locker = new ProjectLocker(_ph.ProjectDocument)) {
                        if (!locker.Locked) {
                            Ump.Provider.MsgBox(LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Cannot_lock_project, LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise, MessageBoxButton.OK, MessageBoxImage.Hand);
                            return;
                        }

                        foreach (var node in folders)
                            (node as FolderNodeViewModel).SynchroniseCmdExecute(parameter);

                        locker.NeedUpdate = true;
                    }
                }
            }
        }

        public bool SynchoniseShareFoldersCmdCanExecute(object parameter) {
            return true;
        }

        /// <summary>
        /// Same flow as the other variants but with no Yes/No confirmation: file-system folders are
        /// synchronised as soon as the lock is taken.
        /// </summary>
        public void SynchoniseFileSystemFoldersCmdExecute(object parameter) {
            IEnumerable<BaseTreeNodeVm> folders = CollectTopLevelFoldersIn(Children, RepositoryType.Local).Where(c => c.IsLocalMapped);
            if (folders.Where(c => c is FolderNodeViewModel && (c as FolderNodeViewModel).FolderRole != FolderRole.WorkingFolder).Count() == 0) {
                Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_SynchoniseNoFolders, LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise, MessageBoxButton.OK, MessageBoxImage.Hand);
                return;
            }

            using (new InCommandState(_ph.ProjectBrowserViewModel)) {
                using (var locker = new ProjectLocker(_ph.ProjectDocument)) {
                    if (!locker.Locked) {
                        Ump.Provider.MsgBox(LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Cannot_lock_project, LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise, MessageBoxButton.OK, MessageBoxImage.Hand);
                        return;
                    }

                    foreach (var node in folders)
                        (node as FolderNodeViewModel).SynchroniseCmdExecute(parameter);

                    locker.NeedUpdate = true;
                }
            }
        }

        public bool SynchoniseFileSystemFoldersCmdCanExecute(object parameter) {
            return true;
        }

        /// <summary>
        /// Gathers folders of every repository, then keeps those mapped to any of the share,
        /// ProjectWise or the local file system.
        /// </summary>
        public void SynchoniseAllFoldersCmdExecute(object parameter) {
            IEnumerable<BaseTreeNodeVm> folders = CollectTopLevelFoldersIn(Children).Where(c => c.IsProjectShareMapped || c.IsPwMapped || c.IsLocalMapped);
            if (folders.Where(c => c is FolderNodeViewModel && (c as FolderNodeViewModel).FolderRole != FolderRole.WorkingFolder).Count() == 0) {
                Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_SynchoniseNoFolders, LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise, MessageBoxButton.OK, MessageBoxImage.Hand);
                return;
            }

            // The `||` short-circuits. When no non-working folder is PW- or Share-mapped (for
            // example only local folders), the confirmation is skipped and the sync runs directly.
            // Otherwise the user must answer Yes.
            if (folders.Where(c => c is FolderNodeViewModel && (c as FolderNodeViewModel).FolderRole != FolderRole.WorkingFolder && ((c as FolderNodeViewModel).IsPwMapped||(c as FolderNodeViewModel).IsProjectShareMapped)).Count() == 0 || 
                Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_SynchoniseFoldersQuestion, CmdSessionIds.ProjSyncMsgSessionId, LocalizedStrings.Synchronize_folders_session_ChkText, LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise, MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes) {
                using (new InCommandState(_ph.ProjectBrowserViewModel)) {
                    using (var locker = new ProjectLocker(_ph.ProjectDocument)) {
                        if (!locker.Locked) {
                            Ump.Provider.MsgBox(LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Cannot_lock_project, LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise, MessageBoxButton.OK, MessageBoxImage.Hand);
                            return;
                        }

                        // Folders of all three repository kinds go through the same per-folder
                        // synchronise call.
                        foreach (var node in folders)
                            (node as FolderNodeViewModel).SynchroniseCmdExecute(parameter);

                        locker.NeedUpdate = true;
                    }
                }
            }
        }

        public bool SynchoniseAllFoldersCmdCanExecute(object parameter) {
            return true;
        }

        /// <summary>
        /// Creates a project folder of the given role under the project lock. Undefined and
        /// working-folder roles go straight to the editor dialog. Every other role first browses
        /// the chosen repository and stops if the user maps nothing. On OK, the folder is added to
        /// the project and a node is inserted into the tree.
        /// </summary>
        public void CreateFolder(FolderRole role = FolderRole.Undefined, RepositoryType? repositoryWhere = null) {
            // `ScopesLogger` is disposed at the end of the `using`, so it spans every exit path,
            // including the early returns below.
            using (new ScopesLogger()) {
                using (var locker = new ProjectLocker(_ph.ProjectDocument)) {
                    if (!locker.Locked) {
                        Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_CreateFolderCmdExecute_Cannot_lock_project, LocalizedStrings.ProjectNodeViewModel_CreateFolderCmdExecute_Create_Folder, MessageBoxButton.OK, MessageBoxImage.Hand);
                        return;
                    }

                    // Only a draft at this point; it joins the project only if the dialog is
                    // confirmed.
                    var projFolder = new ProjectFolder() { FolderRole = role, Project = _ph.ProjectDocument.Project };

                    var vm = new FolderEditorViewModel() { 
                        Project = _ph.ProjectDocument.Project, 
                        ProjectDocument = _ph.ProjectDocument, 
                        Folder = projFolder,
                        ParameterProvider = _ph.ParameterProvider,
                    };

                    if (role != FolderRole.Undefined && role != FolderRole.WorkingFolder) {
                        // An explicit repository wins. Otherwise the default follows the hosting,
                        // e.g. a null `repositoryWhere` on a ProjectWise-hosted document gives
                        // `RepositoryType.PW`, and on any other document gives
                        // `RepositoryType.ProjectShare`. So the parent "Add … Location" entries
                        // never browse the local file system.
                        RepositoryType repositoryType = repositoryWhere != null ? (RepositoryType)repositoryWhere : (_ph.ProjectDocument.IsProjectWiseHosted ? RepositoryType.PW : RepositoryType.ProjectShare);

                        vm.Location = repositoryType;

                        if (repositoryType == RepositoryType.PW) {
                            vm.BrowsePwCmdExecute(null);

                            // Cancelling the browse, or picking nothing, leaves the folder
                            // unmapped. Returning here releases the lock without creating
                            // anything.
                            if (!vm.IsPWMapped)
                                return;
                        }
                        else if (repositoryType == RepositoryType.ProjectShare) {
                            vm.BrowseConnectCmdExecute(null);

                            if (!vm.IsProjectShareMapped)
                                return;
                        }
                        else if (repositoryType == RepositoryType.Local) {
                            vm.BrowseLocalCmdExecute(null);

                            // The local case checks the general `IsMapped` flag rather than a
                            // repository-specific one.
                            if (!vm.IsMapped)
                                return;
                        }
                    }

                    // Working folders start with a fixed default name that the user can still
                    // change in the dialog.
                    if (role == FolderRole.WorkingFolder)
                        projFolder.Name = "Work in progress";

                    FolderEditorWindow dlg = new FolderEditorWindow() {
                        Title = LocalizedStrings.ProjectNodeViewModel_CreateFolderCmdExecute_Create_Folder,
                        DataContext = vm,
                    };

                    // `ShowDialog` returns a nullable bool, so comparing with `true` treats both
                    // Cancel and null as "do not create".
                    if (dlg.ShowDialog() == true) {
                        _ph.ProjectDocManager.TrackFeature(FeatureTrackingIds.CreateLocation);
                        Project.Add(projFolder);
                        // Inserts before the last two children, which the `Children` getter always
                        // appends as the environment and project mapping nodes. Example: [F1, F2,
                        // Env, Proj] has Count 4, so the new node goes to index 2, giving [F1, F2,
                        // New, Env, Proj]. This uses the `_children` field directly, so it depends
                        // on `Children` having been built already.
                        _children.Insert(_children.Count - 2, new FolderNodeViewModel(this, projFolder, _ph));

                        locker.NeedUpdate = true;
                        // Raises a change notification for the `Children` property name, taken
                        // from the lambda, so bindings re-read the collection.
                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
                    }
                }
            }
        }

        /// <summary>
        /// A folder with no role, so `CreateFolder` opens the editor with no repository browse.
        /// </summary>
        public void CreateFolderCmdExecute(object parameter) {
            CreateFolder(FolderRole.Undefined);
        }

        public bool CloseCmdCanExecute(object parameter) {
            return true;
        }

        public void CreateWorkingFolderCmdExecute(object parameter) {
            CreateFolder(FolderRole.WorkingFolder);
        }

        public bool CreateWorkingFolderCmdCanExecute(object parameter) {
            return true;
        }

        /// <summary>
        /// The parent menu entry passes no repository, so `CreateFolder` picks PW or ProjectShare
        /// from the document's hosting. The Pw/Share/Local variants below pin the repository
        /// explicitly. The same pairing repeats for the publish, family publish and eTransmit
        /// roles.
        /// </summary>
        public void CreateContentFolderCmdExecute(object parameter) {
            CreateFolder(FolderRole.ExternalContent);
        }

        public bool CreateContentFolderCmdCanExecute(object parameter) {
            return true;
        }

        public void CreatePwContentFolderCmdExecute(object parameter) {
            CreateFolder(FolderRole.ExternalContent, RepositoryType.PW);
        }

        public bool CreatePwContentFolderCmdCanExecute(object parameter) {
            return true;
        }

        public void CreateShareContentFolderCmdExecute(object parameter) {
            CreateFolder(FolderRole.ExternalContent, RepositoryType.ProjectShare);
        }

        public bool CreateShareContentFolderCmdCanExecute(object parameter) {
            return true;
        }

        public void CreateLocalContentFolderCmdExecute(object parameter) {
            CreateFolder(FolderRole.ExternalContent, RepositoryType.Local);
        }

        public bool CreateLocalContentFolderCmdCanExecute(object parameter) {
            return true;
        }

        public void CreatePublishFolderCmdExecute(object parameter) {
            CreateFolder(FolderRole.PublishFolder);
        }

        public bool CreatePublishFolderCmdCanExecute(object parameter) {
            return true;
        }

        public void CreatePwPublishFolderCmdExecute(object parameter) {
            CreateFolder(FolderRole.PublishFolder, RepositoryType.PW);
        }

        public bool CreatePwPublishFolderCmdCanExecute(object parameter) {
            return true;
        }

        public void CreateSharePublishFolderCmdExecute(object parameter) {
            CreateFolder(FolderRole.PublishFolder, RepositoryType.ProjectShare);
        }

        public bool CreateSharePublishFolderCmdCanExecute(object parameter) {
            return true;
        }

        public void CreateLocalPublishFolderCmdExecute(object parameter) {
            CreateFolder(FolderRole.PublishFolder, RepositoryType.Local);
        }

        public bool CreateLocalPublishFolderCmdCanExecute(object parameter) {
            return true;
        }

        public void CreateFamilyPublishFolderCmdExecute(object parameter) {
            CreateFolder(FolderRole.FamilyPublishFolder);
        }

        public bool CreateFamilyPublishFolderCmdCanExecute(object parameter) {
            return true;
        }

        public void CreatePwFamilyPublishFolderCmdExecute(object parameter) {
            CreateFolder(FolderRole.FamilyPublishFolder, RepositoryType.PW);
        }

        public bool CreatePwFamilyPublishFolderCmdCanExecute(object parameter) {
            return true;
        }

        public void CreateShareFamilyPublishFolderCmdExecute(object parameter) {
            CreateFolder(FolderRole.FamilyPublishFolder, RepositoryType.ProjectShare);
        }

        public bool CreateShareFamilyPublishFolderCmdCanExecute(object parameter) {
            return true;
        }

        public void CreateLocalFamilyPublishFolderCmdExecute(object parameter) {
            CreateFolder(FolderRole.FamilyPublishFolder, RepositoryType.Local);
        }

        public bool CreateLocalFamilyPublishFolderCmdCanExecute(object parameter) {
            return true;
        }

        public void CreateETransmitFolderCmdExecute(object parameter) {
            CreateFolder(FolderRole.ETransmitFolder);
        }

        public bool CreateETransmitFolderCmdCanExecute(object parameter) {
            return true;
        }

        public void CreatePwETransmitFolderCmdExecute(object parameter) {
            CreateFolder(FolderRole.ETransmitFolder, RepositoryType.PW);
        }

        public bool CreatePwETransmitFolderCmdCanExecute(object parameter) {
            return true;
        }

        public void CreateShareETransmitFolderCmdExecute(object parameter) {
            CreateFolder(FolderRole.ETransmitFolder, RepositoryType.ProjectShare);
        }

        public bool CreateShareETransmitFolderCmdCanExecute(object parameter) {
            return true;
        }

        public void CreateLocalETransmitFolderCmdExecute(object parameter) {
            CreateFolder(FolderRole.ETransmitFolder, RepositoryType.Local);
        }

        public bool CreateLocalETransmitFolderCmdCanExecute(object parameter) {
            return true;
        }

        /// <summary>
        /// Closing is delegated to the project browser view model, which receives the project
        /// itself.
        /// </summary>
        public void CloseCmdExecute(object parameter) {
            _ph.ProjectBrowserViewModel.CloseCmdExecute(Project);
        }

        public bool CreateFolderCmdCanExecute(object parameter) {
            return true;
        }

        public void AssocToCurrentDocumentCmdExecute(object parameter) {
        }

        public bool AssocToCurrentDocumentCmdCanExecute(object parameter) {
            return true;
        }

        /// <summary>
        /// Lets the user pick a Connect project for this project and stores its id and name. The
        /// change is refused while any folder mapping or item document lives in the project share,
        /// since that content depends on the current association.
        /// </summary>
        public void AssignConnectedProjectCmdExecute(object parameter) {
            // Processes pending Windows Forms messages before the checks and dialogs below run.
            global::System.Windows.Forms.Application.DoEvents();

            using (new ScopesLogger()) {
                // The current values seed the picker through `ref` and are overwritten only when
                // the user confirms a choice.
                string id = Project.ConnectProjectId, name = Project.ConnectProjectName;

                // Checks both folder mappings and the flat item list; the can-execute method
                // checks folders only.
                if (Project.Folders.Any(f => f.MappedRepositoryFolder != null && f.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.ProjectShare) ||
                    Project.ItemsFlat.Any(i => i.Document != null && i.Document.Repository.RepositoryType == RepositoryType.ProjectShare)) {
                    Ump.Provider.MsgBox(LocalizedStrings.AssociationCannotBeChangedBecauseofPsBinding, LocalizedStrings.AssociateProject, MessageBoxButton.OK, MessageBoxImage.Hand);
                    return;
                }

                using (var locker = new ProjectLocker(_ph.ProjectDocument)) {
                    if (!locker.Locked) {
                        Ump.Provider.MsgBox(LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_Cannot_lock_project, LocalizedStrings.AssociateProject, MessageBoxButton.OK, MessageBoxImage.Hand);
                        return;
                    }

                    // A false return means the picker was dismissed. Nothing is changed, and the
                    // lock is released without `NeedUpdate`.
                    if (ConnectClient.Instance.ChooseProject(LocalizedStrings.SelectProjectToAssociate, 0, ref id, ref name)) {
                        // Runs the same share-binding check again once the picker has returned,
                        // before anything is written.
                        if (Project.Folders.Any(f => f.MappedRepositoryFolder != null && f.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.ProjectShare) ||
                      Project.ItemsFlat.Any(i => i.Document != null && i.Document.Repository.RepositoryType == RepositoryType.ProjectShare)) {
                            Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_CreateFolderCmdExecute_Cannot_lock_project, LocalizedStrings.AssociateProject, MessageBoxButton.OK, MessageBoxImage.Hand);
                            return;
                        }

                        _ph.ProjectDocument.Project.ConnectProjectId = id;
                        _ph.ProjectDocument.Project.ConnectProjectName = name;
                        // The id and name are already written, so they stay even if a notification
                        // step below throws.
                        locker.NeedUpdate = true;
                        // These calls tell listeners about the new association and rebuild the
                        // menu so the Share sub-entries become visible. Any exception is only
                        // logged, not shown.
                        try {
                            _ph.RaiseCurrentObjectUpdated(Object);
                            ConnectClient.Instance.RaiseSignInStatusChanged(true);
                            UpdateContextMenu();
                        }
                        catch {
                            Ump.Provider.WriteError("Cannot update connected project", false);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Enabled only for ProjectWise-hosted documents with no folder mapped to the project
        /// share. Item documents are checked later, in the execute method.
        /// </summary>
        public bool AssignConnectedProjectCmdCanExecute(object parameter) {
            if (_ph.ProjectDocument.IsProjectWiseHosted)
                return !Project.Folders.Any(f => f.MappedRepositoryFolder != null && f.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.ProjectShare);

            return false;
        }

        /// <summary>
        /// Saves a copy of the project through the DMS save dialog, then opens that copy and makes
        /// it the selected project.
        /// </summary>
        public void SaveAsCmdExecute(object parameter) {
            using (new ScopesLogger()) {
                // The format comes from the `.PwdiProj` extension, and the dialog shows it under
                // the localized "Project" description.
                SaveFormat fmt = SaveFormat.FromExtension(".PwdiProj");
                fmt.Description = LocalizedStrings.Project;

                // Local saving and switching the data source are turned off. The dialog opens with
                // the project name, and the current DMS document is passed as `OriginalDocument`.
                SaveDocumentDialog dlg = new SaveDocumentDialog(PwdiProjectPresentationDms.Dms.Provider) {
                    AllowLocal = false,
                    AllowDSSwitch = false,
                    DefaultFormat = fmt,
                    Name = Project.Name,
                    OriginalDocument = _ph.ProjectDocument.Document.AsDmsDocument(),
                };

                // Starts the dialog in the current document's folder, but only when the document
                // has a DMS counterpart.
                if (_ph.ProjectDocument.Document.AsDmsDocument() != null)
                    dlg.Folder = _ph.ProjectDocument.Document.AsDmsDocument().Folder;

                var result = dlg.ShowDialog();
                if (result == DmsDialogResult.OK) {
                    // The file is written outside the `try`, so an exception here is not caught by
                    // the handler below. A failure in the reopen steps inside the `try` shows the
                    // failure message even though the copy already exists.
                    _ph.ProjectDocument.Project.SaveAs(dlg.SavedDocument.ApplicationFilePath);
                    try {
                        var newDoc = new SolriLia.ProjectDocument(new PwProjectDocument(dlg.SavedDocument));
                        newDoc.Project.Load();
                        // The reopened project is renamed to the saved file's name without its
                        // extension, e.g. a path ending in `Bridge.PwdiProj` gives the name
                        // `Bridge`.
                        newDoc.Project.Name = global::System.IO.Path.GetFileNameWithoutExtension(dlg.SavedDocument.ApplicationFilePath);
                        newDoc.EndUpdate(true, false, true);

                        _ph.ProjectDocManager.SelectProject(newDoc, _ph.ProjectBrowserViewModel.RecentListViewModel);
                    }
                    catch {
                        Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_SaveAsCmdExecute_Failed_to_save_the_project, LocalizedStrings.ProjectNodeViewModel_SaveAsCmdExecute_Save_As, MessageBoxButton.OK, MessageBoxImage.Hand);
                    }
                }
                else if (result == DmsDialogResult.Failed)
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_SaveAsCmdExecute_Failed_to_save_the_project, LocalizedStrings.ProjectNodeViewModel_SaveAsCmdExecute_Save_As, MessageBoxButton.OK, MessageBoxImage.Hand);
            }
        }

        public bool SaveAsCmdCanExecute(object parameter) {
            return true;
        }

        /// <summary>
        /// Built lazily on first access: one folder node per project folder in `Project.Folders`
        /// order, then the environment-mappings node and the project-mappings node. `CreateFolder`
        /// relies on these two always being last.
        /// </summary>
        public override global::System.Collections.ObjectModel.ObservableCollection<BaseTreeNodeVm> Children {
            get {
                if (_children == null) {
                    _children = new global::System.Collections.ObjectModel.ObservableCollection<BaseTreeNodeVm>();
                    foreach (var folder in Project.Folders) {
                        _children.Add(new FolderNodeViewModel(this, folder, _ph));
                    }

                    _children.Add(new EnviromentMappingsNodeViewModel(this, _ph));
                    _children.Add(new ProjectMappingsNodeViewModel(this, _ph));
                }
                return _children;

            }
        }

        /// <summary>
        /// Reconciles child nodes against `Project.Folders` through the base class's generic
        /// helper, using `actualObjects` keyed by Guid.
        /// </summary>
        public override void UpdateChildren(Dictionary<Guid, NamedObject> actualObjects) {
            UpdateChildren<FolderNodeViewModel, ProjectFolder>(actualObjects, Project.Folders);
        }

        /// <summary>
        /// Each read creates a new window whose data context is the `Project` itself, so edits made
        /// there go straight to the project object.
        /// </summary>
        protected override Window EditorDialog {
            get {
                return new ProjectPropertiesWindow() {
                    Title = String.Format(LocalizedStrings.ProjectNodeViewModel_EditorDialog_Project___0___Properties, Project.Name),
                    DataContext = Project
                };
            }
        }

        /// <summary>
        /// The document path when the project document is connected; otherwise an empty string.
        /// </summary>
        public string Moniker {
            get {
                if (_ph.ProjectDocument.IsConnected)
                    return _ph.ProjectDocument.DocumentPath;

                return "";
            }
        }

        /// <summary>
        /// Unlock and Delete apply only to a project stored as a `ProjectShareDocument`.
        /// </summary>
        public bool UnlockCmdCanExecute(object parameter) {
            return _ph.ProjectDocument.Document is ProjectShareDocument;
        }

        /// <summary>
        /// Shows who locked the project and when, then asks before freeing the server lock. The
        /// cast has no null check; the matching can-execute and menu build limit this command to
        /// `ProjectShareDocument`.
        /// </summary>
        public void UnlockCmdExecute(object parameter) {
            var doc = _ph.ProjectDocument.Document as ProjectShareDocument;
            // Nothing to do when the server reports no lock; the user is told and the method
            // returns.
            if (!doc.LockedOnServer) {
                Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_The_project_is_not_locked_, LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_Project_unlock, MessageBoxButton.OK, MessageBoxImage.Information);
                return;
            }

            try {
                IFileInformation fileInfo = doc.FileInfo;

                if (fileInfo == null) {
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_Failed_to_unlock_the_project_, LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_Project_unlock, MessageBoxButton.OK, MessageBoxImage.Hand);
                    return;
                }

                DateTime time;
                string timeStampStr = fileInfo.ModifiedTimeStamp;
                // A parsable timestamp is reformatted with `DateTime.ToString()` in the current
                // culture; otherwise the raw string is shown as received.
                if (DateTime.TryParse(fileInfo.ModifiedTimeStamp, out time))
                    timeStampStr = time.ToString();

                // The `ModifiedBy` user stands in for the lock holder, shown as "you" when it
                // matches the signed-in Connect user.
                string lockingUserStr = ConnectClient.Instance.IsCurrentUserId(fileInfo.ModifiedBy) ? LocalizedStrings.You : LocalizedStrings.OtherUser;
                string message = string.Format(LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_, _ph.ProjectDocument.Project.ConnectProjectName, lockingUserStr, timeStampStr);
                if (Ump.Provider.MsgBox(message, LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_Project_unlock, MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes) {
                    // `Free` returns an HTTP status. Only `OK` counts as success, and any other
                    // code is turned into readable text by `ErrorUtils.ToErrorDescription`.
                    var ret = doc.Free();
                    if (ret == HttpStatusCode.OK) {
                        Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_The_project_is_not_unlocked_, LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_Project_unlock, MessageBoxButton.OK, MessageBoxImage.Information);
                    }
                    else {
                        Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_Failed_to_unlock_the_project_ + "\n" + ErrorUtils.ToErrorDescription(ret, LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_Project), LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_Project_unlock, MessageBoxButton.OK, MessageBoxImage.Hand);
                    }
                }
            }
            catch {
                Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_Failed_to_unlock_the_project_, LocalizedStrings.ProjectNodeViewModel_UnlockCmdExecute_Project_unlock, MessageBoxButton.OK, MessageBoxImage.Hand);
            }
        }

        public bool DeleteProjectCmdCanExecute(object parameter) {
            return _ph.ProjectDocument.Document is ProjectShareDocument;
        }

        /// <summary>
        /// Deletes the project file from the project share after confirmation and closes it only if
        /// the server reports success.
        /// </summary>
        public void DeleteProjectCmdExecute(object parameter) {
            var doc = _ph.ProjectDocument.Document as ProjectShareDocument;
            // Checks both that the document is a share document and that it still exists on the
            // server, before the user is asked to confirm.
            if (doc == null || !doc.Exists) {
                Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_DeleteProjectCmdExecute_The_project_is_not_exist_, LocalizedStrings.ProjectNodeViewModel_DeleteProjectCmdExecute_Delete_project, MessageBoxButton.OK, MessageBoxImage.Hand);
                return;
            }

            if (Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_DeleteProjectCmdExecute_, LocalizedStrings.ProjectNodeViewModel_DeleteProjectCmdExecute_Delete_project, MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes) {
                var ret = doc.Delete();
                if (ret == HttpStatusCode.OK) {
                    // The current project is closed only after a successful delete. On failure it
                    // stays open and the status is described to the user.
                    _ph.ProjectDocManager.CloseCurrentProject();
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_DeleteProjectCmdExecute_The_project_is_deleted_, LocalizedStrings.ProjectNodeViewModel_DeleteProjectCmdExecute_Delete_project, MessageBoxButton.OK, MessageBoxImage.Information);
                }
                else {
                    Ump.Provider.MsgBox(LocalizedStrings.ProjectNodeViewModel_DeleteProjectCmdExecute_Failed_to_delete_the_project_ + "\n" + ErrorUtils.ToErrorDescription(ret, LocalizedStrings.ProjectNodeViewModel_DeleteProjectCmdExecute_Project), LocalizedStrings.ProjectNodeViewModel_DeleteProjectCmdExecute_Delete_project, MessageBoxButton.OK, MessageBoxImage.Hand);
                }
            }
        }
    }
}
