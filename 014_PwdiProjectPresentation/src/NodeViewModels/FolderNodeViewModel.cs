/*
 * A tree node for a project folder. It builds child nodes for the folder's subfolders and
 * active-version items on demand, keeps flags for the kind of repository the folder is mapped to,
 * and builds a context menu whose entries depend on the folder role and mapping. Every command
 * that changes the project (create folder, create item, exclude, synchronise, manage link
 * versions) first takes a ProjectLocker on the project document. If the lock is not obtained it
 * shows a message box and stops; after changing the model it sets NeedUpdate. Afterwards the node
 * either edits its cached _children collection directly or sets it to null so the Children getter
 * rebuilds it, and then raises a Children change so the bound tree refreshes.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using PwdiProject;
using PwdiProjectPresentation.Converters;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Utils;
using System.Collections.ObjectModel;
using PwdiProjectPresentation.Links;

namespace PwdiProjectPresentation.NodeViewModels
{
    public class FolderNodeViewModel : BaseTreeNodeWithCommandsVm
    {
        /// <summary>
        /// The base Object cast to ProjectFolder; null when Object holds some other type.
        /// </summary>
        ProjectFolder Pfolder
        {
            get { return Object as ProjectFolder; }
        }

        public FolderNodeViewModel(BaseTreeNodeWithCommandsVm parent, ProjectFolder pfolder, ProjectPresentation.IProjectHolder ph)
            : base(parent, pfolder, ph)
        {
            // The icon comes from the folder role. UpdateContextMenu sets it again, so a changed
            // role shows up the next time the menu is built.
            Image = FolderRoleToImageConverter.GetImage(pfolder.FolderRole);
            UpdateMappingState();
        }

        /// <summary>
        /// Runs only when the folder has a mapped repository folder: it clears all three flags,
        /// then sets the one that matches the repository type. When the folder is unmapped, the
        /// flags keep whatever values they had before.
        /// </summary>
        private void UpdateMappingState()
        {
            if (Pfolder.MappedRepositoryFolder != null)
            {
                IsPwMapped = false;
                IsLocalMapped = false;
                IsProjectShareMapped = false;
                if (Pfolder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.ProWorks)
                {
                    IsPwMapped = true;
                }

                if (Pfolder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.Local)
                {
                    IsLocalMapped = true;
                }

                if (Pfolder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.ProjectShare)
                {
                    IsProjectShareMapped = true;
                }
            }
        }

        /// <summary>
        /// Re-reads only the mapping flags. SyncWithObject on the parent folder calls it for each
        /// child, and ManageVersionsCmdExecute calls it on every cached child.
        /// </summary>
        public override void UpdateItemView()
        {
            UpdateMappingState();
        }

        /// <summary>
        /// Rebuilds the menu from scratch each time, in this order: create entries, Exclude,
        /// repository entries behind a separator, Manage Link Versions, observer entries, then a
        /// separator and Properties.
        /// </summary>
        protected override void UpdateContextMenu()
        {
            Image = FolderRoleToImageConverter.GetImage(Pfolder.FolderRole);

            _contextMenuItems = new List<ContextMenuItem>();
            // Only folders with the Aec role can hold subfolders. CreateItemCanExecute rejects
            // Aec, so no folder offers both create entries.
            if (CreateFolderCanExecute(Pfolder))
            {
                _contextMenuItems.Add(new ContextMenuItem
                {
                    Name = LocalizedStrings.FolderNodeViewModel_UpdateContextMenu_Create_Folder___,
                    Parameter = Object,
                    ItemCommand =
                        new ObservableCommand(
                            CreateFolderCanExecute, CreateFolderCmdExecute, Object, CommandId.CreateFolder)
                });
            }

            // Items can be created by hand only in unmapped folders. Mapped folders get their
            // content from Synchronise instead.
            if (CreateItemCanExecute(Pfolder))
            {
                _contextMenuItems.Add(new ContextMenuItem
                {
                    Name = LocalizedStrings.FolderNodeViewModel_UpdateContextMenu_Create_item___,
                    Parameter = Object,
                    ItemCommand =
                        new ObservableCommand(
                            CreateItemCanExecute, CreateItemCmdExecute, Object, CommandId.CreateItem)
                });
            }

            // Exclude is added for every folder, regardless of role or mapping.
            _contextMenuItems.Add(new ContextMenuItem
            {
                Name = LocalizedStrings.ExcludeFolder,
                Parameter = Object,
                ItemCommand = new ObservableCommand(DeleteCmdCanExecute, DeleteCmdExecute, Object, CommandId.Delete)
            });

            // Show in explorer and Synchronise both need a mapped repository folder, which matches
            // their CanExecute checks.
            if (Pfolder.MappedRepositoryFolder != null)
            {
                if (_contextMenuItems.Any())
                {
                    _contextMenuItems.Add(ContextMenuItem.Separator);
                }

                _contextMenuItems.Add(new ContextMenuItem
                {
                    Name = LocalizedStrings.FolderNodeViewModel_UpdateContextMenu_Show_in_explorer,
                    Parameter = Object,
                    ItemCommand =
                        new ObservableCommand(
                            ShowInExplorerCmdCanExecute, ShowInExplorerCmdExecute, Object, CommandId.ShowInExplorer)
                });
                _contextMenuItems.Add(new ContextMenuItem
                {
                    Name = LocalizedStrings.FolderNodeViewModel_UpdateContextMenu_Synchronise_content,
                    Parameter = Object,
                    ItemCommand =
                        new ObservableCommand(
                            SynchroniseCmdCanExecute, SynchroniseCmdExecute, Object, CommandId.Synchronise)
                });
            }

            // Shown only for History folders mapped to a ProWorks repository that have at least
            // one direct item with other versions.
            if (Pfolder.FolderRole == FolderRole.History && Pfolder.IsPwMapped && ManageVersionsCmdCanExecute(Pfolder))
            {
                _contextMenuItems.Add(new ContextMenuItem
                {
                    Name = LocalizedStrings.FolderNodeViewModel_UpdateContextMenu_Manage_Link_Versions___,
                    Parameter = Object,
                    ItemCommand =
                        new ObservableCommand(ManageVersionsCmdCanExecute,
                                              ManageVersionsCmdExecute, Object,
                                              CommandId.ManageLinksVersions)
                });
            }

            // An external observer, when one is registered, can append its own entries. They land
            // before the final separator and Properties.
            if (ObservableCommand.Observer != null)
            {
                ObservableCommand.Observer.AddCustomItemsToMenu(Object, _contextMenuItems);
            }

            _contextMenuItems.Add(ContextMenuItem.Separator);

            // Properties is wired to the base class's rename command pair, not to a command of its
            // own.
            _contextMenuItems.Add(new ContextMenuItem
            {
                Name = LocalizedStrings.FolderNodeViewModel_UpdateContextMenu_Properties___,
                Parameter = Object,
                ItemCommand = new ObservableCommand(RenameCmdCanExecute, RenameCmdExecute, Object, CommandId.Rename)
            });

            // Notifies ContextMenuItems because the list is replaced rather than changed in place.
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ContextMenuItems));
        }

        /// <summary>
        /// Collects every descendant folder and item. If any master project links to those items,
        /// the user must confirm first. Then it removes the items, the subfolders and their direct
        /// items, and this folder from the project, and detaches the folder from its parent. It
        /// returns false only when the user declines the warning.
        /// </summary>
        protected override bool HandleDeleteThisItem()
        {
            var subFolders = new List<ProjectFolder>();
            var items = new List<ProjectItem>();
            Pfolder.CollectChildren(subFolders, items);
            // Caps how many master project names the warning lists, so a large set does not flood
            // the message box.
            const int nameMaxToShow = 5;
            var masterProjects = _ph.ProjectDocument.Project.GetMasterProjects(items);

            if (masterProjects.Count > 0)
            {
                // Quotes each name and joins them with newlines. With masters A and B this gives
                // "'A'\n'B'". The next two steps turn it into "\n'A'\n'B'\n". With seven masters,
                // only the first five are joined, and "..." is appended in place of the final
                // newline.
                var names =
                    masterProjects.Take(nameMaxToShow)
                        .Select(item => item.Name)
                        .Select(n => "'" + n + "'")
                        .Aggregate((i, j) => i + "\n" + j);

                names += masterProjects.Count > nameMaxToShow ? "..." : "\n";

                names = "\n" + names;

                var msg = string.Format(LocalizedStrings.FolderNodeViewModel_HandleDeleteThisItem_Items_in_selected_to_delete_folder_are_linked_by_project_s_Are_you_sure_you_want_to_exclude_selected_item_anyway, names);
                if (MessageBoxResult.Yes !=
                    Ump.Provider.MsgBox(msg, LocalizedStrings.ExcludeFolder,
                     MessageBoxButton.YesNo, MessageBoxImage.Question))
                {
                    return false;
                }
            }

            // Items are removed from the project before their folders, so no item is left pointing
            // at a removed folder.
            foreach (var it in items)
            {
                _ph.ProjectDocument.Project.Remove(it);
            }

            foreach (var fld in subFolders)
            {
                foreach (var it in fld.Items)
                {
                    _ph.ProjectDocument.Project.Remove(it);
                }
                _ph.ProjectDocument.Project.Remove(fld);
            }

            _ph.ProjectDocument.Project.Remove(Pfolder);

            // Detaching from the parent folder is what makes the parent's Folders, and so its
            // rebuilt Children, leave this folder out. A top-level folder has no parent and is
            // only removed from the project.
            if (Pfolder.ParentFolder != null)
            {
                Pfolder.ParentFolder.Remove(Pfolder);
            }

            return true;
        }

        /// <summary>
        /// Runs in this order: lock, check that the object exists, confirm with the user, then
        /// HandleDeleteThisItem. Only when that succeeds does it clear this node's children, tell
        /// the project holder, and invalidate the parent's child cache.
        /// </summary>
        public override void DeleteCmdExecute(object parameter)
        {
            using (var asc = new ScopesLogger())
            {
                using (var locker = new ProjectLocker(_ph.ProjectDocument))
                {
                    if (!locker.Locked)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_Cannot_lock_project,
                    LocalizedStrings.ExcludeFolder, MessageBoxButton.OK, MessageBoxImage.Stop);
                        return;
                    }
                    if (Object == null)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_The_object_is_not_found_in_the_project, LocalizedStrings.ExcludeFolder,
                                    MessageBoxButton.OK, MessageBoxImage.Stop);
                        return;
                    }

                    if (Ump.Provider.MsgBox(string.Format(LocalizedStrings.ExcludeFolderConfirmation, Object.Name), LocalizedStrings.ExcludeFolder,
                     MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                    {
                        // NeedUpdate is set before the delete attempt. So the locker is flagged
                        // even when the user then declines the master project warning.
                        locker.NeedUpdate = true;
                        if (HandleDeleteThisItem())
                        {
                            locker.NeedUpdate = true;
                            // to prevent double updating of Children
                            if (_children != null)
                            {
                                _children.Clear();
                            }
                            Name = Object.Name;
                            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));

                            _ph.RaiseCurrentObjectUpdated(Object);
                            if (_parent != null)
                            {
                                // Setting the parent's cache to null makes its Children getter
                                // rebuild from the model. The rebuilt list no longer contains this
                                // node, because the folder was detached from its parent.
                                _parent._children = null;
                                _parent.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
                            }

                        }

                    }
                }
            }
        }

        /// <summary>
        /// Each read creates a new window and view model that edit this folder in place, with
        /// access to the project holder's parameter provider.
        /// </summary>
        override protected Window EditorDialog
        {
            get
            {
                return new FolderEditorWindow
                {
                    Title = LocalizedStrings.FolderNodeViewModel_EditorDialog_Folder_Properties,
                    DataContext = new FolderEditorViewModel
                    {
                        Project = _ph.ProjectDocument.Project,
                        ProjectDocument = _ph.ProjectDocument,
                        Folder = Pfolder,
                        ParameterProvider = _ph.ParameterProvider
                    }
                };
            }
        }

        /// <summary>
        /// Checks by Id that the folder still exists in the project, because the model may have
        /// changed while the lock was not held. It then edits a new folder in a dialog and adds it
        /// only if the dialog returns true. If the user cancels, newFolder is thrown away without
        /// touching the project.
        /// </summary>
        public void CreateFolderCmdExecute(object parameter)
        {
            using (var asc = new ScopesLogger())
            {
                using (var locker = new ProjectLocker(_ph.ProjectDocument))
                {
                    if (!locker.Locked)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Cannot_lock_project,
                    LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Create_Folder, MessageBoxButton.OK, MessageBoxImage.Stop);
                        return;
                    }
                    if (Pfolder == null || _ph.ProjectDocument.Project.GetAllFolders().FirstOrDefault(fld => fld.Id == Pfolder.Id) == null)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Parent_folder_is_not_found_in_project,
                    LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Create_Folder, MessageBoxButton.OK, MessageBoxImage.Stop);
                        return;
                    }
                    var newFolder = new ProjectFolder { Project = _ph.ProjectDocument.Project };
                    var editor = new FolderEditorWindow
                    {
                        Title = LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Create_Folder,
                        DataContext = new FolderEditorViewModel
                        {
                            Project = _ph.ProjectDocument.Project,
                            ProjectDocument = _ph.ProjectDocument,
                            Folder = newFolder,
                        }
                    };
                    if (editor.ShowDialog() == true)
                    {
                        _ph.ProjectDocManager.TrackFeature(PwdiProjectPresentation.FeatureTracking.FeatureTrackingIds.CreateLocation);
                        Pfolder.Add(newFolder);
                        // Subfolder nodes are kept ahead of item nodes. With children [F1, F2, I1,
                        // I2], the first item is at index 2, so the new folder is inserted there.
                        // With no item nodes it is appended at the end.
                        var item = _children.FirstOrDefault(i => i is ItemNodeViewModel);
                        int insertIndex = item!=null? _children.IndexOf(item) : _children.Count;
                        _children.Insert(insertIndex, new FolderNodeViewModel(this, newFolder, _ph));
                        locker.NeedUpdate = true;
                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
                    }
                }
            }
        }

        /// <summary>
        /// Same role check that decides whether the Create Folder menu entry appears.
        /// </summary>
        public bool CreateFolderCanExecute(object parameter)
        {
            return Pfolder.FolderRole == FolderRole.Aec;
        }

        /// <summary>
        /// Syncs the folder's WIP items through the project document, then refreshes each child's
        /// mapping flags. Reading Children here builds the cache if it did not exist yet.
        /// </summary>
        public override void SyncWithObject()
        {
            _ph.ProjectDocument.SyncWIPItems(Pfolder);
            foreach (var child in Children)
            {
                (child as BaseTreeNodeWithCommandsVm).UpdateItemView();
            }
        }

        /// <summary>
        /// Calls SyncWithObject before the existence check so the project state is current. After a
        /// confirmed dialog, the new item is added to both the folder and the project's item list,
        /// and its node goes at the end, after the subfolders.
        /// </summary>
        public void CreateItemCmdExecute(object parameter)
        {
            using (var asc = new ScopesLogger())
            {
                using (var locker = new ProjectLocker(_ph.ProjectDocument))
                {
                    if (!locker.Locked)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Cannot_lock_project,
                    LocalizedStrings.FolderNodeViewModel_CreateItemCmdExecute_Create_Item, MessageBoxButton.OK, MessageBoxImage.Stop);
                        return;
                    }
                    SyncWithObject();
                    if (Pfolder == null || _ph.ProjectDocument.Project.GetAllFolders().FirstOrDefault(f => f.Id == Pfolder.Id) == null)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Parent_folder_is_not_found_in_project,
                    LocalizedStrings.FolderNodeViewModel_CreateItemCmdExecute_Create_Item, MessageBoxButton.OK, MessageBoxImage.Stop);
                        return ;
                    }

                    // The new item is linked to its parent folder before the editor opens, but is
                    // only added to the folder once the dialog is confirmed.
                    var newItem = new ProjectItem { ParentFolder = Pfolder };
                    var editor = new ItemEditorWindow
                    {
                        Title = LocalizedStrings.FolderNodeViewModel_CreateItemCmdExecute_Create_Item,
                        DataContext = new ItemEditorViewModel
                        {
                            ProjectDocument = _ph.ProjectDocument,
                            Item = newItem,
                        }
                    };
                    if (editor.ShowDialog() == true)
                    {
                        _ph.ProjectDocManager.TrackFeature(PwdiProjectPresentation.FeatureTracking.FeatureTrackingIds.CreateItem);
                        Pfolder.Add(newItem);
                        _ph.ProjectDocument.Project.Add(newItem);
                        _children.Add(new ItemNodeViewModel((BaseTreeNodeWithCommandsVm)this, newItem, _ph));
                        locker.NeedUpdate = true;
                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
                    }
                }
            }
        }

        /// <summary>
        /// Allows only unmapped, non-Aec folders, the inverse of the role rule in
        /// CreateFolderCanExecute.
        /// </summary>
        public bool CreateItemCanExecute(object parameter)
        {
            return (Pfolder.MappedRepositoryFolder == null && Pfolder.FolderRole != FolderRole.Aec);
        }

        public bool ShowInExplorerCmdCanExecute(object parameter)
        {
            return Pfolder.MappedRepositoryFolder != null;
        }

        /// <summary>
        /// A project share mapping opens its portal folder URL through the connect client. Any
        /// other mapping opens the repository path with the shell. Any exception, such as a path
        /// that no longer exists, ends in a single error message.
        /// </summary>
        public void ShowInExplorerCmdExecute(object parameter)
        {
            try
            {
                if (Pfolder.IsProjectShareMapped)
                {
                    var path = ProjectShare.ProjectShareAPI.GetPortalFolderUrl(Pfolder.Project.ConnectProjectId, Pfolder.MappedRepositoryFolder.RepositoryId);
                    Process.Start(ConnectClient.ConnectClient.Instance.GetA2PUrl(path));
                }
                else
                {
                    Process.Start(Pfolder.MappedRepositoryFolder.RepositoryPath);
                } 
            }
            catch
            {
                Ump.Provider.MsgBox(LocalizedStrings.CannotOpenLocation,
                    LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Stop);
            }
        }

        /// <summary>
        /// Same condition as ShowInExplorerCmdCanExecute: only mapped folders can be synchronised.
        /// </summary>
        public bool SynchroniseCmdCanExecute(object parameter)
        {
            return Pfolder.MappedRepositoryFolder != null;
        }

        /// <summary>
        /// Picks the sync path from the mapping. ProWorks uses SyncFolder. Project share loads
        /// items only when the current user name is non-empty. All other mappings load local items.
        /// After that it drops the child cache and rebuilds the menu, since Manage Link Versions
        /// depends on the items that were just loaded.
        /// </summary>
        public void SynchroniseCmdExecute(object parameter)
        {
            using (var command = new InCommandState(_ph.ProjectBrowserViewModel))
            {
                using (var asc = new ScopesLogger())
                {
                    using (var locker = new ProjectLocker(_ph.ProjectDocument))
                    {
                        if (!locker.Locked)
                        {
                            Ump.Provider.MsgBox(LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Cannot_lock_project,
                        LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise, MessageBoxButton.OK, MessageBoxImage.Stop);
                            return;
                        }

                        if (Pfolder.IsPwMapped)
                        {
                            _ph.ProjectDocument.SyncFolder(Pfolder, true);
                        }
                        else if(Pfolder.IsProjectShareMapped)
                        {
                            if (!string.IsNullOrEmpty(ConnectClient.ConnectClient.Instance.CurrentUserName))
                            {
                                _ph.ProjectDocument.Project.PopulateProjectShareItems(Pfolder);
                            }
                        }
                        else
                        {
                            _ph.ProjectDocument.Project.PopulateLocalItems(Pfolder);
                        }

                        locker.NeedUpdate = true;
                        _children = null;
                        _ph.RaiseCurrentObjectUpdated(Pfolder);
                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
                        UpdateContextMenu();

                        // Synchronising a History folder can change the versions that master items
                        // link to. So it collects the attachments of items in Master-role folders
                        // that point into this folder and updates each distinct master object in
                        // the browser once.
                        if (Pfolder.FolderRole == FolderRole.History)
                        {
                            var itms = _ph.ProjectDocument.Project.ItemsFlat.Where(i => i.ParentFolder != null && i.ParentFolder.FolderRole == FolderRole.Master);
                            if (itms.Any())
                            {
                                var atts = itms.SelectMany(itm => itm.Attachments).Where(att => att.ProjectItem != null && att.ProjectItem.ParentFolder.Id == Pfolder.Id);

                                var masters = atts.Select(a => a.MasterObject).Distinct().ToList();
                                masters.ForEach(m => _ph.ProjectBrowserViewModel.Update(m as ProjectItem));
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Built lazily: subfolders first, then the folder's active-version items. Older versions
        /// of an item get no node. Setting _children to null anywhere forces a rebuild on the next
        /// read.
        /// </summary>
        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                if (_children == null)
                {
                    _children = new ObservableCollection<BaseTreeNodeVm>();
                    foreach (var f in Pfolder.Folders)
                    {
                        _children.Add(new FolderNodeViewModel(this, f, _ph));
                    }

                    foreach (var i in Pfolder.GetActiveVersionItems())
                    {
                        _children.Add(new ItemNodeViewModel(this, i, _ph));
                    }
                }
                return _children;
            }
        }

        /// <summary>
        /// Reconciles the existing child nodes with the current model through the base class's
        /// generic routine, once for subfolders and once for active-version items, using the
        /// supplied map of current objects by Id.
        /// </summary>
        public override void UpdateChildren(Dictionary<Guid, NamedObject> actualObjects)
        {
            UpdateChildren<FolderNodeViewModel, ProjectFolder>(actualObjects, Pfolder.Folders);
            UpdateChildren<ItemNodeViewModel, ProjectItem>(actualObjects, Pfolder.GetActiveVersionItems());
        }

        /// <summary>
        /// True for a mapping to any repository type.
        /// </summary>
        public bool IsBound
        {
            get
            {
                return Pfolder.MappedRepositoryFolder != null;
            }
        }

        /// <summary>
        /// Like IsBound, but only for ProWorks repositories. It reads the repository directly
        /// instead of the cached flags.
        /// </summary>
        public bool IsPwBound
        {
            get
            {
                return Pfolder.MappedRepositoryFolder != null &&
                       Pfolder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.ProWorks;
            }
        }
        /// <summary>
        /// True only for ProWorks-bound folders whose role is Aanap or Wip.
        /// </summary>
        public bool NeesdMapping
        {
            get
            {
                return IsPwBound && (Pfolder.FolderRole == FolderRole.Aanap || Pfolder.FolderRole == FolderRole.Wip);
            }
        }

        /// <summary>
        /// Syncs the folder from its repository first, so that ManageLinksVm sees the latest
        /// versions. When no versions are found, it offers to run a full synchronise and then
        /// returns without opening the dialog.
        /// </summary>
        public void ManageVersionsCmdExecute(object parameter)
        {
            using (var asc = new ScopesLogger())
            {
                using (var locker = new ProjectLocker(_ph.ProjectDocument))
                {
                    if (!locker.Locked)
                    {
                        Ump.Provider.MsgBox(LocalizedStrings.AttachmentNodeVm_DetachCmdExecute_Cannot_lock_project,
                    LocalizedStrings.AttachmentNodeVm_RenameCmdExecute_Edit_attachment, MessageBoxButton.OK, MessageBoxImage.Stop);
                        return;
                    }

                    _ph.ProjectDocument.SyncFolder(Pfolder, true);
                    var linkVm = new ManageLinksVm(Pfolder);
                    if(linkVm.LinkVersions.Count == 0)
                    {
                        if (MessageBoxResult.Yes ==
                            Ump.Provider.MsgBox(LocalizedStrings.FolderNodeViewModel_ManageVersionsCmdExecute_There_is_no_available_versions,
                                                LocalizedStrings.RefVersionsManager, MessageBoxButton.YesNo, MessageBoxImage.Question))
                        {
                            SynchroniseCmdExecute(parameter);
                        }
                        return;
                    }
                    

                    var tgtWindow = new ManageLinks { ManageLinksVm = linkVm };

                    if (tgtWindow.ShowDialog() == true)
                    {
                        // After a confirmed dialog, changes are applied. On success, the cached
                        // children are refreshed, along with every affected location other than
                        // this one and every affected master. This folder itself is updated after
                        // any confirmed dialog, whether or not the changes applied.
                        if (linkVm.ApplyChanges(_ph, false))
                        {
                            if (_children != null)
                            {
                                foreach (BaseTreeNodeWithCommandsVm c in _children)
                                {
                                    c.UpdateItemView();
                                }
                            }

                            linkVm.AffectedLocations.Where(l => l.Id != Object.Id).ToList().ForEach(l => _ph.ProjectBrowserViewModel.Update(l));
                            linkVm.AffectedMasters.ForEach(m => _ph.ProjectBrowserViewModel.Update(m));
                        }
                        locker.NeedUpdate = true;
                        _ph.ProjectBrowserViewModel.Update(Pfolder);
                    }
                }
            }
        }

        /// <summary>
        /// Checks only direct items, not subfolders. The same check decides whether the menu entry
        /// appears and whether the command is enabled.
        /// </summary>
        public virtual bool ManageVersionsCmdCanExecute(object parameter)
        {
            return Pfolder != null && Pfolder.Items.Any(itm => itm.GetOtherVersions().Any());
        }
    }
}
