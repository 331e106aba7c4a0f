/*
 * Tree-node view model for one project folder: it builds the folder's context menu and lazily
 * creates its child nodes, subfolders first and then active-version items. The menu depends on the
 * folder role and on which repository type the folder is mapped to. Each editing command opens a
 * ProjectLocker on the project document and stops with a message box if the lock fails. It then
 * changes the project model, sets NeedUpdate and raises property-change notifications so the tree
 * refreshes. The nodes share the `_children` cache, the `_contextMenuItems` list and the `_ph`
 * holder; a null `_children` means the list is rebuilt from the model on the next read of
 * Children.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Linq.Expressions;
using System.Windows;
using PwdiProject;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Converters;
using PwdiProjectPresentation.FeatureTracking;
using PwdiProjectPresentation.ProjectShare;
using PwdiProjectPresentation.Utils;
using PwdiProjectPresentation.Links;
using PwdiProjectPresentation.ProjectPresentation;
using ProjectWise.Integrations.Common.Utils;
using System.Diagnostics;
using System.IO;
using PwdiProjectPresentation.ConnectClient;
using PwdiProjectPresentation.Messages;

namespace PwdiProjectPresentation.NodeViewModels
{
    /// <summary>
    /// A node view model representing a Folder
    /// </summary>
    public class FolderNodeViewModel : BaseTreeNodeWithCommandsVm
    {
        /// <summary>
        /// Casts the base Object with `as`, so it yields null when Object is not a ProjectFolder;
        /// most members below dereference it without checking.
        /// </summary>
        private ProjectFolder Pfolder { get { return this.Object as ProjectFolder; } }
        
        public FolderNodeViewModel(BaseTreeNodeWithCommandsVm parent, ProjectFolder pfolder, IProjectHolder ph) :
            base(parent, pfolder, ph)
        {
            // The icon is chosen from the folder role here, and UpdateContextMenu chooses it again
            // so that a changed role is reflected.
            Image = FolderRoleToImageConverter.GetImage(pfolder.FolderRole);
            // The list must exist before AddContextMenuItems runs, because that method reads its
            // Count first.
            _contextMenuItems = new List<ContextMenuItem>();
            AddContextMenuItems();
            // Sets the mapping flags once at construction; UpdateItemView repeats this later.
            UpdateMappingState();
        }

        public FolderRole FolderRole
        {
            get { return this.Pfolder.FolderRole; }
        }

        /// <summary>
        /// The flags change only when a mapping exists; with no MappedRepositoryFolder, the values
        /// they already hold are left as they are.
        /// </summary>
        private void UpdateMappingState()
        {
            if (Pfolder.MappedRepositoryFolder != null)
            {
                // All three flags are cleared first, so at most one ends up true. For example, a
                // PW repository gives IsPwMapped true and the other two false, and an unlisted
                // repository type leaves all three false.
                this.IsPwMapped = false;
                this.IsLocalMapped = false;
                this.IsProjectShareMapped = false;
                if (Pfolder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.PW)
                {
                    this.IsPwMapped = true;
                }
                if (Pfolder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.Local)
                {
                    this.IsLocalMapped = true;
                }
                if (Pfolder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.ProjectShare)
                {
                    this.IsProjectShareMapped = true;
                }
            }
        }

        /// <summary>
        /// Refreshing this node's view only re-reads the mapping flags; it does not rebuild the
        /// menu or the children.
        /// </summary>
        public override void UpdateItemView()
        {
            UpdateMappingState();
        }

        #region (IProjectWise Specific)

        /// <summary>
        /// Rebuilds the whole menu in this order: create folder, create item, exclude, then a
        /// separator with show-in-explorer and synchronise if mapped, then manage versions, custom
        /// items, a separator and properties.
        /// </summary>
        private void AddContextMenuItems()
        {
            if(_contextMenuItems.Count != 0)
            {
                _contextMenuItems.Clear();
            }
            

            // Create folder
            if (CreateFolderCanExecute(Pfolder))
            {
                // Offered only when CreateFolderCanExecute allows it, which here means the role is
                // Unspecified; the same predicate is also passed to the command.
                _contextMenuItems.Add(new ContextMenuItem()
                {
                    Name = LocalizedStrings.FolderNodeViewModel_UpdateContextMenu_Create_Folder___,
                    Parameter = this.Object,
                    ItemCommand = new ObservableCommand(CreateFolderCanExecute, CreateFolderCmdExecute,
                        this.Object, CommandId.CreateFolder)
                });
            }

            // Create item
            if (CreateItemCanExecute(Pfolder))
            {
                // Offered only for an unmapped folder whose role is not Unspecified, so a folder
                // never gets both create entries.
                _contextMenuItems.Add(new ContextMenuItem()
                {
                    Name = LocalizedStrings.FolderNodeViewModel_UpdateContextMenu_Create_item___,
                    Parameter = this.Object,
                    ItemCommand = new ObservableCommand(CreateItemCanExecute, CreateItemCmdExecute,
                        this.Object, CommandId.CreateItem)
                });
            }

            // Exclude is added for every folder, whatever its role or mapping.
            _contextMenuItems.Add(new ContextMenuItem()
            {
                Name = LocalizedStrings.ExcludeFolder,
                Parameter = this.Object,
                ItemCommand = new ObservableCommand(DeleteCmdCanExecute, DeleteCmdExecute,
                        this.Object, CommandId.Delete)
            });

            if (this.Pfolder.MappedRepositoryFolder != null)
            {
                // Separator
                if (_contextMenuItems.Any())
                {
                    // Separates the mapping-dependent commands from the entries above them.
                    _contextMenuItems.Add(ContextMenuItem.Separator);
                }

                // Show in explorer
                _contextMenuItems.Add(new ContextMenuItem()
                {
                    Name = LocalizedStrings.FolderNodeViewModel_UpdateContextMenu_Show_in_explorer,
                    Parameter = this.Object,
                    ItemCommand = new ObservableCommand(ShowInExplorerCmdCanExecute, ShowInExplorerCmdExecute,
                        this.Object, CommandId.ShowInExplorer)
                });

                // Synchronise
                _contextMenuItems.Add(new ContextMenuItem()
                {
                    Name = LocalizedStrings.FolderNodeViewModel_UpdateContextMenu_Synchronise_content,
                    Parameter = this.Object,
                    ItemCommand = new ObservableCommand(SynchroniseCmdCanExecute, SynchroniseCmdExecute,
                        this.Object, CommandId.Synchronise)
                });
            }



            //Manage versions command
            if (this.Pfolder.FolderRole == FolderRole.ProjectWiseFolder && this.Pfolder.IsPwMapped &&
                ManageVersionsCmdCanExecute(Pfolder))
            {
                // Needs a ProjectWise-role folder that is PW-mapped and holds at least one item
                // with other versions; the menu is rebuilt after a synchronise, so this is checked
                // again then.
                _contextMenuItems.Add(new ContextMenuItem()
                {
                    Name = LocalizedStrings.FolderNodeViewModel_UpdateContextMenu_Manage_Link_Versions___,
                    Parameter = this.Object,
                    ItemCommand = new ObservableCommand(ManageVersionsCmdCanExecute, ManageVersionsCmdExecute,
                        this.Object, CommandId.ManageLinksVersions)
                });
            }

            // Add custom command items
            if (ObservableCommand.Observer != null)
            {
                // The static observer may append extra entries; they land before the final
                // separator and properties entry.
                ObservableCommand.Observer.AddCustomItemsToMenu(this.Object, _contextMenuItems);
            }

            // Separator
            _contextMenuItems.Add(ContextMenuItem.Separator);

            // Rename
            _contextMenuItems.Add(new ContextMenuItem()
            {
                Name = LocalizedStrings.FolderNodeViewModel_UpdateContextMenu_Properties___,
                Parameter = this.Object,
                ItemCommand = new ObservableCommand(RenameCmdCanExecute, RenameCmdExecute, this.Object, CommandId.Rename)
            });

            // `List<T>` raises no collection notifications, so a property change for
            // ContextMenuItems is raised after the list is rebuilt in place.
            this.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.ContextMenuItems));
        }

        /// <summary>
        /// Called after a synchronise so that the icon and the role- and version-dependent entries
        /// match the current model.
        /// </summary>
        protected override void UpdateContextMenu()
        {
            Image = FolderRoleToImageConverter.GetImage(Pfolder.FolderRole);
            AddContextMenuItems();
        }

        /// <summary>
        /// Collects every descendant folder and linked master item, warns if other projects link
        /// those items, and removes everything from the project. It returns false only when the
        /// user declines the warning, and in that case nothing has been removed.
        /// </summary>
        protected override bool HandleDeleteThisItem()
        {
            List<ProjectFolder> folderDescendants = new List<ProjectFolder>();
            List<ProjectItem> masterItems = new List<ProjectItem>();
            Pfolder.CollectChildren(folderDescendants, masterItems);

            // At most this many linking project names are listed in the warning.
            const int NumberOfPartentProjectsToDisplay = 5;
            var masterProjects = _ph.ProjectDocument.Project.GetMasterProjects(masterItems);
            if (masterProjects.Count > 0)
            {
                // Count is above zero, so Aggregate has at least one element. For example, masters
                // A, B and C give `'A'`, `'B'` and `'C'` on separate lines.
                var masterProjectNames = masterProjects.Take(NumberOfPartentProjectsToDisplay).Select(item => item.Name).Select(n => "'" + n + "'").Aggregate((i, j) => i + "\n" + j);
                // With seven masters, the first five names are shown followed by "..."; with five
                // or fewer, a newline ends the list.
                masterProjectNames += masterProjects.Count > NumberOfPartentProjectsToDisplay ? "..." : "\n";
                masterProjectNames = '\n' + masterProjectNames;
                masterProjectNames = string.Format(LocalizedStrings.FolderNodeViewModel_HandleDeleteThisItem_Items_in_selected_to_delete_folder_are_linked_by_project_s_Are_you_sure_you_want_to_exclude_selected_item_anyway, masterProjectNames);
                if (Messages.Ump.Provider.MsgBox(masterProjectNames, LocalizedStrings.ExcludeFolder, MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
                {
                    return false;
                }
            }

            // Master items are removed before the folders, so the project drops them even though
            // they are not visited through folder.Items below.
            foreach (var masterItem in masterItems)
            {
                _ph.ProjectDocument.Project.Remove(masterItem);
            }

            // For each descendant folder, its items are removed from the project first and then
            // the folder itself.
            foreach (var folder in folderDescendants)
            {
                foreach (var item in folder.Items)
                {
                    _ph.ProjectDocument.Project.Remove(item);
                }
                _ph.ProjectDocument.Project.Remove(folder);
            }

            // The folder leaves the project's list first; it is then detached from its parent
            // folder if it has one, and a root folder has no parent to update.
            _ph.ProjectDocument.Project.Remove(Pfolder);
            if (Pfolder.ParentFolder != null)
            {
                Pfolder.ParentFolder.Remove(Pfolder);
            }

            return true;
        }

        /// <summary>
        /// Exclude this folder from the project
        /// </summary>
        /// <param name="parameter"></param>
        public override void DeleteCmdExecute(object parameter)
        {
            // Takes the lock, checks that the object exists, asks for confirmation, then calls
            // HandleDeleteThisItem and refreshes this node and its parent.
            using (new ScopesLogger())
            {
                using (var pl = new ProjectLocker(_ph.ProjectDocument))
                {
                    if (!pl.Locked)
                    {
                        Messages.Ump.Provider.MsgBox(LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_Cannot_lock_project,
                            LocalizedStrings.ExcludeFolder, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }//We need a document which to modify. If there is no current document, we can not proceed.

                    if (this.Object == null)
                    {
                        Messages.Ump.Provider.MsgBox(LocalizedStrings.BaseTreeNodeWithCommandsVm_RenameCmdExecute_The_object_is_not_found_in_the_project,
                            LocalizedStrings.ExcludeFolder, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    } //We need some object to modify. If there is no current object we can not proceed.

                    if (Messages.Ump.Provider.MsgBox(string.Format(LocalizedStrings.ExcludeFolderConfirmation, this.Object.Name), LocalizedStrings.ExcludeFolder,
                            MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
                        return;

                    // NeedUpdate is set before the delete, so it stays true even when the user
                    // then declines the linked-projects warning.
                    pl.NeedUpdate = true;
                    if (this.HandleDeleteThisItem())
                    {
                        pl.NeedUpdate = true;

                        // The removed folder has no children left, so the cached list is emptied
                        // rather than rebuilt.
                        if (_children != null)
                            _children.Clear();

                        this.Name = this.Object.Name;
                        this.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.Children));
                        _ph.RaiseCurrentObjectUpdated(this.Object);

                        if (_parent != null)
                        {
                            // Only a folder parent has its cache dropped, so its Children getter
                            // rebuilds from the model without this folder; any other parent type
                            // only receives the notification.
                            var parent = _parent as FolderNodeViewModel;
                            if (parent != null)
                                parent._children = null;
                            _parent.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => _parent.Children));
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Each read creates a new window bound to this folder, with the project's parameter
        /// provider passed to the editor.
        /// </summary>
        protected override Window EditorDialog
        {
            get
            {
                return new FolderEditorWindow()
                {
                    Title = LocalizedStrings.FolderNodeViewModel_EditorDialog_Folder_Properties, 
                    DataContext = new FolderEditorViewModel(){
                        Project = _ph.ProjectDocument.Project,
                        ProjectDocument = _ph.ProjectDocument,
                        Folder = Pfolder,
                        ParameterProvider = _ph.ParameterProvider}
                };
            }
        }

        /// <summary>
        /// Create new folder
        /// </summary>
        /// <param name="parameter"></param>
        public void CreateFolderCmdExecute(object parameter)
        {
            // Takes the lock, checks that this folder still exists, shows the folder editor for a
            // new folder, and adds the folder to the model and the tree only if the dialog is
            // accepted.
            using (new ScopesLogger())
            {
                using (var pl = new ProjectLocker(_ph.ProjectDocument))
                {
                    if (!pl.Locked)
                    {
                        Messages.Ump.Provider.MsgBox(LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Cannot_lock_project,
                            LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Create_Folder, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    // The node can outlive its folder in the project, so the folder is looked up
                    // again by Id among all the project's folders.
                    if (Pfolder == null || _ph.ProjectDocument.Project.GetAllFolders().FirstOrDefault(fld => fld.Id == Pfolder.Id) == null)
                    {
                        Messages.Ump.Provider.MsgBox(LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Parent_folder_is_not_found_in_project,
                            LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Create_Folder, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    // The new folder knows its project but joins the model only after the dialog
                    // returns true; cancelling drops it.
                    var newFolder = new ProjectFolder() { Project = _ph.ProjectDocument.Project };
                    var w = new FolderEditorWindow()
                    {
                        Title = LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Create_Folder,
                        DataContext = new FolderEditorViewModel() {Project = _ph.ProjectDocument.Project, ProjectDocument = _ph.ProjectDocument, Folder = newFolder}
                    };
                    // `ShowDialog` returns a nullable bool, so both false and null count as
                    // cancelled.
                    if (w.ShowDialog() == true)
                    {

                        _ph.ProjectDocManager.TrackFeature(FeatureTrackingIds.CreateLocation);
                        // Add new folder to project model
                        Pfolder.Add(newFolder);

                        // Add folder to the tree.
                        if (_children != null)
                        {
                            // If the children are already built, the new node is inserted before
                            // the first item node, keeping folders ahead of items as in Children.
                            // For example, [F1, F2, I1] gives index 2, and with no items it goes
                            // at the end. If the cache is null, nothing is inserted and the getter
                            // picks the folder up later from Pfolder.Folders.
                            var firstItem = _children.FirstOrDefault(i => i is ItemNodeViewModel);
                            var ind = firstItem != null ? _children.IndexOf(firstItem) : _children.Count; 
                            _children.Insert(ind, new FolderNodeViewModel(this, newFolder, this._ph));
                        }
                        pl.NeedUpdate = true;
                        this.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.Children));
                    }
                }
            }
        }

        /// <summary>
        /// Ignores its parameter and checks only this folder's role.
        /// </summary>
        public bool CreateFolderCanExecute(object parameter)
        {
            return Pfolder.FolderRole == FolderRole.Unspecified;
        }

        /// <summary>
        /// Syncs work-in-progress items for this folder, then refreshes every child's view. Reading
        /// Children here builds the cache if it is null.
        /// </summary>
        public override void SyncWithObject()
        {
            _ph.ProjectDocument.SyncWIPItems(Pfolder);
            foreach (var item in this.Children)
                item.UpdateItemView();
        }

        /// <summary>
        /// Create new project item
        /// </summary>
        /// <param name="parameter"></param>
        public void CreateItemCmdExecute(object parameter)
        {
            // Takes the lock, syncs, checks that this folder still exists, shows the item editor,
            // and adds the accepted item to the folder, the project and the tree.
            using (new ScopesLogger())
            {
                using (var pl = new ProjectLocker(_ph.ProjectDocument))
                {
                    if (!pl.Locked)
                    {
                        Messages.Ump.Provider.MsgBox(LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Cannot_lock_project,
                            LocalizedStrings.FolderNodeViewModel_CreateItemCmdExecute_Create_Item, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                    // Syncing before the existence check also leaves `_children` built, because
                    // SyncWithObject reads Children.
                    this.SyncWithObject();

                    if (Pfolder == null || _ph.ProjectDocument.Project.GetAllFolders().FirstOrDefault(f => f.Id == Pfolder.Id) == null)
                    {
                        Messages.Ump.Provider.MsgBox(LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Parent_folder_is_not_found_in_project,
                            LocalizedStrings.FolderNodeViewModel_CreateItemCmdExecute_Create_Item, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }

                    // ParentFolder is set before the dialog so the editor sees the item in its
                    // folder; the item joins the model only if the dialog is accepted.
                    var newItem = new ProjectItem() { ParentFolder = Pfolder };
                    var w = new ItemEditorWindow()
                    {
                        Title = LocalizedStrings.FolderNodeViewModel_CreateItemCmdExecute_Create_Item,
                        DataContext = new ItemEditorViewModel() { ProjectDocument = _ph.ProjectDocument, Item = newItem }
                    };

                    if (w.ShowDialog() == true)
                    {
                        _ph.ProjectDocManager.TrackFeature(FeatureTrackingIds.CreateItem);
                        // Add new item to project model
                        Pfolder.Add(newItem);

                        // Add item to the tree.
                        _ph.ProjectDocument.Project.Add(newItem);
                        // `_children` is used without a null check; it was built by the Children
                        // read inside SyncWithObject earlier in this method. The new item node is
                        // appended after any folders.
                        _children.Add(new ItemNodeViewModel(this, newItem, this._ph));
                        pl.NeedUpdate = true;
                        this.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.Children));
                    }
                }
            }
        }

        /// <summary>
        /// The condition is the opposite of CreateFolderCanExecute on role, and it also requires
        /// the folder to be unmapped.
        /// </summary>
        public bool CreateItemCanExecute(object parameter)
        {
            return Pfolder.MappedRepositoryFolder == null && Pfolder.FolderRole != FolderRole.Unspecified;
        }

        /// <summary>
        /// Only a mapped folder has a location to show.
        /// </summary>
        public bool ShowInExplorerCmdCanExecute(object parameter)
        {
            return Pfolder.MappedRepositoryFolder != null;
        }

        /// <summary>
        /// A ProjectShare folder opens its portal URL through the Connect client; any other mapped
        /// folder opens its repository path through the shell.
        /// </summary>
        public void ShowInExplorerCmdExecute(object parameter)
        {
            try
            {
                if (Pfolder.IsProjectShareMapped)
                {
                    var url = ProjectShareAPI.GetPortalFolderUrl(Pfolder.Project.ConnectProjectId, Pfolder.MappedRepositoryFolder.RepositoryId);
                    Process.Start(ConnectClient.ConnectClient.Instance.GetA2PUrl(url));
                }
                else
                {
                    Process.Start(Pfolder.MappedRepositoryFolder.RepositoryPath);
                }
            }
            catch
            {
                // Any exception from building the URL or starting the process ends here as a
                // single generic message.
                Messages.Ump.Provider.MsgBox(LocalizedStrings.CannotOpenLocation, LocalizedStrings.Error, MessageBoxButton.OK, MessageBoxImage.Error);
            }
        }

        /// <summary>
        /// Offered under the same condition as show-in-explorer: the folder must be mapped.
        /// </summary>
        public bool SynchroniseCmdCanExecute(object parameter)
        {
            return Pfolder.MappedRepositoryFolder != null;
        }

        /// <summary>
        /// Runs inside InCommandState. Checks the fileinfo path length, takes the lock, repopulates
        /// the folder according to its mapping, and rebuilds this node's children and menu.
        /// </summary>
        public void SynchroniseCmdExecute(object parameter)
        {
            using (new InCommandState(_ph.ProjectBrowserViewModel))
            {
                using (new ScopesLogger())
                {
                    // The location is the linked path for ProjectShare or local mappings,
                    // otherwise the ProjectWise folder's working directory; it stays empty if
                    // neither applies.
                    var location = "";
                    if (Pfolder.IsProjectShareMapped || Pfolder.IsLocallyMapped)
                    {
                        location = Pfolder.LinkedPath;
                    }
                    else if (Pfolder.GetFolder() != null)
                    {
                        location = Pfolder.GetFolder().WorkdirPath;
                    }
                    var projName = Pfolder.Name + ".PwdiProj";
                    // For example, location `C:\W` and folder name "Site" give
                    // `C:\W\dms\Site.PwdiProj.fileinfo.xml`.
                    var fileName = Path.Combine(Path.Combine(location, "dms"), projName + ".fileinfo.xml");

                    // Returns true and shows an error when the path is at least Win32.MaxPath
                    // long; this check runs before the lock is taken.
                    Func<string, bool> checkPathLength = (path) => { 
                        var isTooLong = path.Length >= Win32.MaxPath;
                        if (isTooLong)
                            Messages.Ump.Provider.MsgBox(string.Format(LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise_Cannot_Synchronise_FileName_Or_PathName_TooLong, path),
                                LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise, MessageBoxButton.OK, MessageBoxImage.Error);
                        return isTooLong;
                    };
                    // A path that is too long ends the command before anything is locked or
                    // synced.
                    if (checkPathLength(fileName))
                    {
                        return;
                    }

                    using (var lk = new ProjectLocker(_ph.ProjectDocument))
                    {
                        if (!lk.Locked)
                        {
                            Messages.Ump.Provider.MsgBox(LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Cannot_lock_project,
                                LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise, MessageBoxButton.OK, MessageBoxImage.Error);
                            return;
                        }

                        // Chooses how to sync from the mapping: a PW folder syncs through the
                        // document, a ProjectShare folder through the Connect project, and
                        // anything else is filled from local items.
                        if (Pfolder.IsPwMapped)
                            _ph.ProjectDocument.SyncFolder(Pfolder, true);
                        else if (Pfolder.IsProjectShareMapped)
                        {
                            // With no current Connect user name, a ProjectShare folder is not
                            // repopulated, but the tree refresh below still runs.
                            if (!string.IsNullOrEmpty(ConnectClient.ConnectClient.Instance.CurrentUserName))
                                //Sync project only if user is legacy connected
                                this._ph.ProjectDocument.Project.PopulateProjectShareItems(Pfolder);
                        }
                        else
                            this._ph.ProjectDocument.Project.PopulateLocalItems(Pfolder);

                        lk.NeedUpdate = true;
                        // Drops the cache so that the Children notification rebuilds it from the
                        // repopulated folder.
                        _children = null;
                        _ph.RaiseCurrentObjectUpdated(Pfolder);
                        OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
                        // The menu is rebuilt because the manage-versions entry depends on the
                        // items just loaded.
                        UpdateContextMenu();

                        // For a ProjectWise folder, this finds items in storage folders whose
                        // attachments point at items in this folder and refreshes each of their
                        // master objects once. `Distinct` keeps a master shared by several
                        // attachments from being updated twice.
                        if (Pfolder.FolderRole == FolderRole.ProjectWiseFolder)
                        {
                            var orphaned = _ph.ProjectDocument.Project.ItemsFlat
                                .Where(i => i.ParentFolder != null && i.ParentFolder.FolderRole == FolderRole.StorageFolder);

                            if (orphaned.Any())
                            {
                                orphaned.SelectMany(itm => itm.Attachments)
                                    .Where(att => att.ProjectItem != null && att.ProjectItem.ParentFolder.Id == this.Pfolder.Id)
                                    .Select(a => a.MasterObject)
                                    .Distinct().ToList()
                                    .ForEach(m => _ph.ProjectBrowserViewModel.Update(m as ProjectItem));
                            }
                        }
                    }
                }
            }
        }

        #endregion


     #region ChildrenUpdate

        /// <summary>
        /// Built lazily on first read: subfolders first, then only the active-version items.
        /// </summary>
        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                if (_children == null)
                {
                    _children = new ObservableCollection<BaseTreeNodeVm>();
                    foreach (var folder in Pfolder.Folders)
                    {
                        _children.Add(new FolderNodeViewModel(this, folder, this._ph));
                    }
                    foreach (var item in Pfolder.GetActiveVersionItems())
                    {
                        _children.Add(new ItemNodeViewModel(this, item, this._ph));
                    }
                }
                return _children;
            }

        }

        /// <summary>
        /// Reconciles the existing child nodes with the current subfolders and active-version items
        /// through the generic base method, folders before items.
        /// </summary>
        public override void UpdateChildren(Dictionary<Guid, NamedObject> actualObjects)
        {
            this.UpdateChildren<FolderNodeViewModel, ProjectFolder>(actualObjects, Pfolder.Folders);
            this.UpdateChildren<ItemNodeViewModel, ProjectItem>(actualObjects, Pfolder.GetActiveVersionItems());
        }

        #endregion

        #region IdsLink

        /// <summary>
        /// True whenever the folder has any mapping, whatever the repository type.
        /// </summary>
        public bool IsBound { get { return Pfolder.MappedRepositoryFolder != null; } }
        public bool IsPwBound
        {
            get
            {
                return Pfolder.MappedRepositoryFolder != null && Pfolder.MappedRepositoryFolder.Repository.RepositoryType == RepositoryType.PW;
            }
        }

        #endregion
        #region ReferenceVersionsManager

        /// <summary>
        /// Is folder concerns any item that could have links
        /// </summary>
        public bool NeesdMapping { get { return IsPwBound && (Pfolder.FolderRole == FolderRole.ByShotGridFolder || Pfolder.FolderRole == FolderRole.BySheetsFolder); } }

        /// <summary>
        /// ManageVersions command execution
        /// </summary>
        /// <param name="parameter"></param>
        public void ManageVersionsCmdExecute(object parameter)
        {
            // Takes the lock and syncs the folder. With no versions available it offers a
            // synchronise; otherwise it shows the manager dialog and applies the changes.
            using (new ScopesLogger())
            {
                using (var pl = new ProjectLocker(_ph.ProjectDocument))
                {
                    if (!pl.Locked)
                    {
                        Messages.Ump.Provider.MsgBox(LocalizedStrings.AttachmentNodeVm_DetachCmdExecute_Cannot_lock_project,
                            LocalizedStrings.AttachmentNodeVm_RenameCmdExecute_Edit_attachment, MessageBoxButton.OK, MessageBoxImage.Error);
                        return;
                    }
                    // Since RM can handle only folder which
                    // not marked as needs synchronization
                    // we should synchronize first
                    _ph.ProjectDocument.SyncFolder(Pfolder, true);
                    // Initialize RM view model
                    var manager = new ManageLinksVm(Pfolder);
                    // With no link versions, the user may choose a synchronise. That call opens
                    // its own ProjectLocker while this one is still held, and this command then
                    // ends.
                    if (!manager.LinkVersions.Any())
                    {
                        if (Messages.Ump.Provider.MsgBox(LocalizedStrings.FolderNodeViewModel_ManageVersionsCmdExecute_There_is_no_available_versions,
                                LocalizedStrings.RefVersionsManager, MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                        {
                            SynchroniseCmdExecute(parameter);
                        }
                        return;
                    }
                    //Show dialog
                    ManageLinks win = new ManageLinks { ManageLinksVm = manager };

                    if (win.ShowDialog() == true)
                    {
                        // After changes are applied, the child views and the affected locations
                        // are refreshed; this folder is left out there and updated once below.
                        if (manager.ApplyChanges(this._ph, false))
                        {
                            // Only existing child nodes are refreshed; an unbuilt cache stays
                            // null.
                            if (_children != null)
                                foreach (var i in _children.Cast<BaseTreeNodeWithCommandsVm>())
                                    i.UpdateItemView();

                            manager.AffectedLocations
                                .Where(l => l.Id != this.Object.Id).ToList()
                                .ForEach(l => _ph.ProjectBrowserViewModel.Update(l));

                            // Master objects touched by the change are refreshed in the browser
                            // too.
                            manager.AffectedMasters.ForEach(m => _ph.ProjectBrowserViewModel.Update(m));
                        }
                        // Set whenever the dialog is accepted, even if ApplyChanges returns false.
                        pl.NeedUpdate = true;
                        _ph.ProjectBrowserViewModel.Update(this.Pfolder);
                    }
                }
            }
        }

        /// <summary>
        /// Manage link version command can execute
        /// </summary>
        public bool ManageVersionsCmdCanExecute(object parameter)
        {
            // True when the folder exists and at least one of its items has other versions.
            return Pfolder != null && Pfolder.Items.Any(itm => itm.GetOtherVersions().Any());
        }

        #endregion
    }
}
