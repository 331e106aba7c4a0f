/*
 * Code-behind for a tree-based project browser that forwards tree selection to the
 * ProjectBrowserViewModel, opens or edits nodes on double-click, and lets the user reorder project
 * folders by drag and drop. Drag state is shared through fields: MouseDown stores the press point
 * and ItemSelected stores the source item. MouseMove starts DoDragDrop once the pointer has moved
 * far enough, DragEnter and DragOver decide whether a Move is allowed via CanDropTo, and Drop
 * records the target. When DoDragDrop returns, MouseMove calls DropItem, which moves the folder in
 * the model under a project lock and refreshes the view.
 */
using System;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using PwdiProject;
using System.Security.Permissions;
using Path = System.IO.Path;
using System.Windows.Input;
using PwdiProjectPresentation.NodeViewModels;
using System.Windows.Media.Media3D;
using PwdiProjectPresentation.Editors;

namespace PwdiProjectPresentation.ProjectPresentation
{
    /// <summary>
    /// Interaction logic for ProjectControl.xaml
    /// </summary>
    public partial class ProjectControl : UserControl
    {
        /// <summary>
        /// Pointer position of the last left-button press, relative to locationTreeView; MouseMove
        /// and DragOver measure the drag distance from it.
        /// </summary>
        private Point _lastMouseDown;
        /// <summary>
        /// Item being dragged; it is set in MouseMove just before DoDragDrop and read by the
        /// drag-enter, drag-over and drop handlers.
        /// </summary>
        private TreeViewItem _draggedItem;
        /// <summary>
        /// Drop target recorded by treeView_Drop and consumed by MouseMove once DoDragDrop returns.
        /// </summary>
        private TreeViewItem _target;
        /// <summary>
        /// Most recently selected tree item; it serves as the drag source, and its parent decides
        /// where folders may be moved.
        /// </summary>
        private TreeViewItem _lastSelectedItem;

        public ProjectControl()
        {
            this.InitializeComponent();
        }

        public ProjectBrowserViewModel ProjectBrowserViewModel
        {
            // The view model is the control's DataContext, so this is null until a
            // ProjectBrowserViewModel is assigned there.
            get => this.DataContext as ProjectBrowserViewModel;
            set => this.DataContext = value;
        }

        void TreeView_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
        {
            // Nodes not derived from BaseTreeNodeWithCommandsVm give null here, which clears both
            // the selected node and the selected item.
            var nodeVm = ((TreeView)sender).SelectedItem as BaseTreeNodeWithCommandsVm;
            if (null != this.ProjectBrowserViewModel)
            {
                this.ProjectBrowserViewModel.SelectedProjectNode = nodeVm;
                // Attachment nodes publish their Attachment instead of Object as the selected
                // project item.
                if (nodeVm is AttachmentNodeVm attachmentNodeVm)
                {
                    this.ProjectBrowserViewModel.SelectedProjectItem = attachmentNodeVm.Attachment;
                }
                else
                {
                    this.ProjectBrowserViewModel.SelectedProjectItem = nodeVm?.Object;
                }
            }
        }

        /// <summary>
        /// Focusing the item under the pointer selects it in WPF, so the context menu applies to
        /// the right-clicked item rather than to the previous selection; the press is then marked
        /// handled.
        /// </summary>
        void TreeView_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
        {
            TreeViewItem treeViewItem = VisualUpwardSearch(e.OriginalSource as DependencyObject);
            if (treeViewItem != null)
            {
                treeViewItem.Focus();
                e.Handled = true;
            }
        }

        static TreeViewItem VisualUpwardSearch(DependencyObject source)
        {
            // Climbs visual parents until a TreeViewItem is found, returning null when the chain
            // ends or reaches a non-visual element such as a text Run.
            while (source != null && !(source is TreeViewItem) && (source is Visual || source is Visual3D))
                source = VisualTreeHelper.GetParent(source);
            return source as TreeViewItem;
        }

        /// <summary>
        /// Returns the element itself if it is a TreeViewItem; otherwise it climbs, stopping with
        /// null once a parent is missing or is not a UIElement.
        /// </summary>
        private TreeViewItem GetNearestContainer(UIElement element)
        {
            TreeViewItem container = element as TreeViewItem;
            while ((container == null) && (element != null))
            {
                element = VisualTreeHelper.GetParent(element) as UIElement;
                container = element as TreeViewItem;
            }
            return container;
        }

        void TreeView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
        {
            // Only double-clicks inside a tree item count, so clicks on empty tree space do
            // nothing.
            if (!(e.OriginalSource is DependencyObject dep))
                return;
            var tvi = VisualTreeUtils.FindParent<TreeViewItem>(dep);
            if (tvi == null)
                return;
            if (((TreeView)sender).SelectedItem is BaseTreeNodeWithCommandsVm tndesVm)
            {
                // Open is preferred; OpenReadOnly is the fallback when the node offers no Open
                // command.
                var ci = tndesVm.ContextMenuItems.FirstOrDefault(cmi => (null != cmi.ItemCommand) && (CommandId.Open == cmi.ItemCommand.CommandId));
                if (null == ci)
                {
                    ci = tndesVm.ContextMenuItems.FirstOrDefault(cmi => (null != cmi.ItemCommand) && (CommandId.OpenReadOnly == cmi.ItemCommand.CommandId));
                }
                if (null != ci)
                {
                    // A node without an Object runs the command on its attachment only if it is an
                    // AttachmentNodeVm; any other such node does nothing.
                    if (null == tndesVm.Object)
                    {
                        if (tndesVm is AttachmentNodeVm attachmentNodeVm)
                        {
                            var att = attachmentNodeVm.Attachment;
                            if (ci.ItemCommand.CanExecute(att))
                            {
                                ci.ItemCommand.Execute(att);
                            }
                        }
                        return;
                    }
                    if (ci.ItemCommand.CanExecute(tndesVm.Object))
                    {
                        ci.ItemCommand.Execute(tndesVm.Object);
                    }
                }
                else if (tndesVm.Object is Mapping || tndesVm.Object is ProjectAttributesSource)
                {
                    // Mapping and ProjectAttributesSource nodes without an open command run their
                    // Edit command on double-click, when it can execute.
                    var editmap = tndesVm.ContextMenuItems.FirstOrDefault(cmi => (null != cmi.ItemCommand) && (CommandId.Edit == cmi.ItemCommand.CommandId));
                    if (null != editmap && editmap.ItemCommand.CanExecute(tndesVm.Object))
                    {
                        editmap.ItemCommand.Execute(tndesVm.Object);
                    }
                }
            }
        }

        void StackPanel_ToolTipOpening(object sender, ToolTipEventArgs e)
        {
            var contMenu = (sender as StackPanel).ContextMenu;
            if (null != contMenu)
            {
                // Suppresses the item's tooltip while its context menu is open.
                if (contMenu.IsOpen)
                {
                    e.Handled = true;
                }
            }
        }

        private void treeView_ItemSelected(object sender, RoutedEventArgs e)
        {
            // The stored item becomes the drag source and the anchor for parent lookups in
            // CanDropTo and DropItem.
            _lastSelectedItem = e.OriginalSource as TreeViewItem;
        }

        private void TreeView_MouseDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ChangedButton == System.Windows.Input.MouseButton.Left)
            {
                // Only left presses reset the drag start point.
                _lastMouseDown = e.GetPosition(this.locationTreeView);
            }
        }

        /// <summary>
        /// Walks visual parents to the nearest enclosing TreeViewItem or TreeView, which is the
        /// ItemsControl holding the item; a null item returns null.
        /// </summary>
        public ItemsControl GetTreeViewItemParent(TreeViewItem item)
        {
            if (null == item)
                return null;
            DependencyObject element = VisualTreeHelper.GetParent(item);
            while (!(element is TreeViewItem || element is TreeView))
            {
                element = VisualTreeHelper.GetParent(element);
            }
            return element as ItemsControl;
        }

        private void treeView_MouseMove(object sender, MouseEventArgs e)
        {
            // Any exception during the drag is caught and ends the handler silently.
            try
            {
                if (e.LeftButton == MouseButtonState.Pressed)
                {
                    Point currentPosition = e.GetPosition(this.locationTreeView);
                    // A drag starts only after the pointer moves more than 10 units on either
                    // axis. For example, with a press at (100, 50) and a move to (104, 61), X
                    // differs by 4 but Y by 11, so the drag begins.
                    if ((Math.Abs(currentPosition.X - _lastMouseDown.X) > 10.0) ||
                        (Math.Abs(currentPosition.Y - _lastMouseDown.Y) > 10.0))
                    {
                        // Reordering requires the selected item's container to hold an
                        // IMovableChildFolders object that permits moving child folders, and only
                        // ProjectFolder nodes can be dragged.
                        var parentIc = GetTreeViewItemParent(_lastSelectedItem);
                        if (parentIc is null)
                            return;
                        if (!(parentIc.DataContext is BaseTreeNodeVm nodeVm))
                            return;
                        if (!(nodeVm.Object is IMovableChildFolders imcfParentObj))
                            return;
                        if (!imcfParentObj.CanMoveChlidFolders)
                            return;
                        _draggedItem = _lastSelectedItem;
                        if (!(_draggedItem.DataContext is BaseTreeNodeVm nodeToMoveVm))
                            return;
                        if (!(nodeToMoveVm.Object is ProjectFolder))
                            return;
                        if (_draggedItem != null)
                        {
                            // DoDragDrop blocks until the drop ends; meanwhile the DragEnter,
                            // DragOver and Drop handlers run, and Drop sets _target and the Move
                            // effect returned here.
                            DragDropEffects finalDropEffect = DragDrop.DoDragDrop(this.locationTreeView, _draggedItem, DragDropEffects.Move);
                            //Checking target is not null and item is dragging(moving)
                            if ((finalDropEffect == DragDropEffects.Move) && (_target != null))
                            {
                                // A Move drop was accepted
                                if (_draggedItem.DataContext != _target.DataContext)
                                {
                                    // A drop onto a container bound to the same node as the
                                    // dragged item is skipped, and the fields are cleared only
                                    // after DropItem has run.
                                    DropItem(_draggedItem, _target);
                                    _target = null;
                                    _draggedItem = null;
                                }
                            }
                        }
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        private void treeView_DragOver(object sender, DragEventArgs e)
        {
            try
            {
                Point currentPosition = e.GetPosition(this.locationTreeView);

                // Within 10 units of the press point the effect is not changed here; beyond that
                // it is recomputed.
                if ((Math.Abs(currentPosition.X - _lastMouseDown.X) > 10.0) ||
                    (Math.Abs(currentPosition.Y - _lastMouseDown.Y) > 10.0))
                {
                    var nearestContainer = GetNearestContainer(e.OriginalSource as UIElement);

                    // Allowed targets are siblings of the dragged item (same logical parent) or
                    // that parent item itself; anything else shows no-drop.
                    if (nearestContainer.Parent == _draggedItem.Parent ||
                       nearestContainer == _draggedItem.Parent)
                    {
                        // Verify that this is a valid drop and then store the drop target
                        if (_draggedItem != nearestContainer && CanDropTo(nearestContainer))
                        {
                            e.Effects = DragDropEffects.Move;
                        }
                        else
                        {
                            e.Effects = DragDropEffects.None;
                        }
                    }
                    else
                    {
                        e.Effects = DragDropEffects.None;
                    }
                }
                // Handled is set in every case, so the event does not bubble further.
                e.Handled = true;
            }
            catch (Exception)
            {
            }
        }

        private void treeView_DragEnter(object sender, DragEventArgs e)
        {
            try
            {
                // Applies the same sibling-or-parent rule as treeView_DragOver, but without the
                // distance check.
                var nearestContainer = GetNearestContainer(e.OriginalSource as UIElement);

                if (nearestContainer.Parent == _draggedItem.Parent ||
                   nearestContainer == _draggedItem.Parent)
                {
                    // Verify that this is a valid drop and then store the drop target
                    if (_draggedItem != nearestContainer && CanDropTo(nearestContainer))
                    {
                        e.Effects = DragDropEffects.Move;
                    }
                    else
                    {
                        e.Effects = DragDropEffects.None;
                    }
                }
                else
                {
                    e.Effects = DragDropEffects.None;
                }
                e.Handled = true;
            }
            catch (Exception)
            {
            }
        }

        private void treeView_DragLeave(object sender, DragEventArgs e)
        {
            // Leaving the tree shows no-drop until the next DragEnter or DragOver recomputes it.
            e.Effects = DragDropEffects.None;
            e.Handled = true;
        }

        /// <summary>
        /// Checks the model side of a folder move. The source must be a folder and the target a
        /// folder or the project, and folders are matched by Id across GetAllFolders. The parent
        /// comes from _lastSelectedItem, not from the target.
        /// </summary>
        private bool CanDropTo(TreeViewItem targetItem)
        {
            var parentIc = GetTreeViewItemParent(_lastSelectedItem);
            if (parentIc is null)
                return false;

            if (!(_draggedItem.DataContext is BaseTreeNodeVm sourceVm))
                return false;

            if (!(sourceVm.Object is ProjectFolder))
                return false;

            if (!(targetItem.DataContext is BaseTreeNodeVm targetVm))
                return false;

            if (!(targetVm.Object is ProjectFolder) && !(targetVm.Object is Project))
                return false;

            if (!((parentIc as TreeViewItem).DataContext is BaseTreeNodeVm parentNodeVm))
                return false;

            var folders = ProjectBrowserViewModel.ProjectDocument.Project.GetAllFolders();
            ProjectFolder sourceObjFolder = folders.FirstOrDefault(f => f.Id == sourceVm.Object.Id);
            if (sourceObjFolder is null)
                return false;
            ProjectFolder targetObjFolder = folders.FirstOrDefault(f => f.Id == targetVm.Object.Id);

            // Under the project node, the source must be a top-level folder, and so must a folder
            // target; with the project node itself as target, only the source is checked.
            if (parentNodeVm.Object is Project projectObj)
            {
                var folds = ProjectBrowserViewModel.ProjectDocument.Project.Folders;
                if (targetObjFolder != null)
                {
                    var source = folds.FirstOrDefault(f => f.Id == sourceObjFolder.Id);
                    var target = folds.FirstOrDefault(f => f.Id == targetObjFolder.Id);

                    if (source is null || target is null)
                        return false;

                    int targetIndex = folds.ToList().IndexOf(target);
                    if (-1 == targetIndex)
                    {
                        return false;
                    }
                }
                else
                {
                    var source = folds.FirstOrDefault(f => f.Id == sourceObjFolder.Id);
                    if (source is null)
                        return false;
                }
                return true;
            }

            // Inside a folder, any folder target is accepted and the project node is refused.
            if (parentNodeVm.Object is ProjectFolder)
                return targetObjFolder != null;

            return false;
        }

        private void PropertyPanel_HyperLinkClicked(object sender, HyperLinkEventArgs e)
        {
            this.ProjectBrowserViewModel.OpenHyperlink(e.text);
        }

        private void SettingsButton_Click(object sender, RoutedEventArgs e)
        {
            // Opens the settings dialog modally; only a true result copies the saved maximum list
            // size into the recent list.
            var settings = new SettingsControl(ProjectBrowserViewModel.MainWindow, this.ProjectBrowserViewModel.ProjectCanBeHostedOnShare);
            if( true == settings.ShowDialog() )
            {
                this.ProjectBrowserViewModel.RecentListViewModel.MaxListSize = Properties.Settings.Default.MaxListSize;
            }
        }

        private void projectControl_DragOver(object sender, DragEventArgs e)
        {
            // Outside the tree nothing may be dropped.
            e.Effects = DragDropEffects.None;
            e.Handled = true;
        }

        private void treeView_Drop(object sender, DragEventArgs e)
        {
            try
            {
                // Starts as no-drop; only when both a container under the pointer and a dragged
                // item exist does the drop become a Move with that container as target. The move
                // itself happens later in treeView_MouseMove.
                e.Effects = DragDropEffects.None;
                e.Handled = true;
                // Find the drop target
                var nearestContainer = GetNearestContainer(e.OriginalSource as UIElement);

                if (nearestContainer != null && _draggedItem != null)
                {
                    _target = nearestContainer as TreeViewItem;
                    e.Effects = DragDropEffects.Move;
                }
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Moves the source folder before the target in the project model, inside InCommandState, a
        /// ScopesLogger and a ProjectLocker. If the lock cannot be taken, a message box is shown
        /// and false is returned.
        /// </summary>
        private bool DropItem(TreeViewItem _sourceItem, TreeViewItem _targetItem)
        {
            var parentIc = GetTreeViewItemParent(_lastSelectedItem);
            if (parentIc is null)
                return false;

            if (!(_sourceItem.DataContext is BaseTreeNodeVm sourceVm))
                return false;

            if (!(_targetItem.DataContext is BaseTreeNodeVm targetVm))
                return false;

            if (!((parentIc as TreeViewItem).DataContext is BaseTreeNodeVm parentNodeVm))
                return false;

            bool need_refresh = false;
            using (var holder = new InCommandState(ProjectBrowserViewModel))
            {
                using (var scope = new ScopesLogger())
                using (var locker = new ProjectLocker(ProjectBrowserViewModel.ProjectDocument))
                {
                    if (!locker.Locked)
                    {
                        Messages.Ump.Provider.MsgBox(LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Cannot_lock_project, LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise, MessageBoxButton.OK, MessageBoxImage.Hand);
                        return false;
                    }

                    var folders = ProjectBrowserViewModel.ProjectDocument.Project.GetAllFolders();
                    ProjectFolder sourceObjFolder = folders.FirstOrDefault(f => f.Id == sourceVm.Object.Id);
                    if (sourceObjFolder is null)
                        return false;
                    ProjectFolder targetObjFolder = folders.FirstOrDefault(f => f.Id == targetVm.Object.Id);

                    IMovableChildFolders parentObjFolder = null;
                    // With the project as parent, the project reorders its own top-level folders,
                    // and a drop on the project node leaves the target null.
                    if (parentNodeVm.Object is Project prObj)
                    {
                        parentObjFolder = ProjectBrowserViewModel.ProjectDocument.Project;
                    }
                    else
                    {
                        parentObjFolder = folders.FirstOrDefault(f => f.Id == parentNodeVm.Object.Id);
                        if (targetObjFolder is null)
                            return false;
                        // A drop on the parent folder node itself passes a null target, as a drop
                        // on the project node does.
                        if (parentNodeVm.Object.Id == targetObjFolder.Id)
                        {
                            targetObjFolder = null;
                        }
                    }
                    if (parentObjFolder.MoveChlidFolderBefore(sourceObjFolder, targetObjFolder))
                    {
                        // NeedUpdate marks the project as changed for the locker; a top-level move
                        // needs a full reload, while a move inside a folder only updates that
                        // folder.
                        locker.NeedUpdate = true;
                        if (parentNodeVm.Object is Project project)
                        {
                            need_refresh = true;
                        }
                        else
                        {
                                ProjectBrowserViewModel.Update(parentNodeVm.Object as IWithParentFolder);
                        }
                    }
                }
            }
            // The reload runs only after the command state, logger scope and lock have been
            // disposed.
            if(need_refresh)
            {
                ProjectBrowserViewModel.ReloadCmdExecute(null);
            }

            return true;
        }
    }
}
