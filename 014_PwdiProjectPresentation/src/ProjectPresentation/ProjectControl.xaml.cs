/*
 * Code-behind for a project browser tree. It passes the tree selection to the bound view model,
 * runs a default command on double-click, focuses the node under a right-click, and lets the user
 * reorder folders by drag and drop. The drag flow runs through shared fields. Selection and
 * mouse-down record the source item and press point. MouseMove starts DoDragDrop, DragEnter and
 * DragOver ask CanDropTo whether to allow a move, and Drop stores the target. When DoDragDrop
 * returns Move, MouseMove calls DropItem, which locks the project, moves the folder and refreshes
 * the view.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using System.Windows.Media.Media3D;
using PwdiProject;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.NodeViewModels;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Projects;
using PwdiProjectPresentation.Properties;

namespace PwdiProjectPresentation.ProjectPresentation
{
	/// <summary>
	/// Interaction logic for ProjectControl.xaml
	/// </summary>
	public partial class ProjectControl : UserControl
	{
		public ProjectControl()
		{
			InitializeComponent();
		}

		/// <summary>
		/// Typed view of DataContext; the getter returns null when DataContext holds any other
		/// type.
		/// </summary>
		public ProjectBrowserViewModel ProjectBrowserViewModel
		{
			get { return this.DataContext as ProjectBrowserViewModel; }
			set { this.DataContext = value; }
		}

		/// <summary>
		/// Attachment nodes publish their Attachment as the selected item, and other nodes publish
		/// their Object. A cleared selection sets both properties to null. Nothing happens while no
		/// view model is bound.
		/// </summary>
		private void TreeView_SelectedItemChanged(object sender, RoutedPropertyChangedEventArgs<object> e)
		{
			var selection = (sender as TreeView).SelectedItem as BaseTreeNodeWithCommandsVm;
			if (ProjectBrowserViewModel != null)
			{
				ProjectBrowserViewModel.SelectedProjectNode = selection;
				if (selection is AttachmentNodeVm)
				{
					ProjectBrowserViewModel.SelectedProjectItem = (selection as AttachmentNodeVm).Attachment;
				}
				else
				{
					ProjectBrowserViewModel.SelectedProjectItem = selection == null ? null : selection.Object;
				}
			}
		}

		/// <summary>
		/// Focuses the item under the pointer so a right-click acts on that node. The event is
		/// marked handled only when an item was found, so clicks on empty space keep their normal
		/// processing.
		/// </summary>
		private void TreeView_PreviewMouseRightButtonDown(object sender, MouseButtonEventArgs e)
		{
			TreeViewItem treeViewItem = ProjectControl.VisualUpwardSearch(e.OriginalSource as DependencyObject);

			if (treeViewItem != null)
			{
				treeViewItem.Focus();
				e.Handled = true;
			}
		}

		/// <summary>
		/// Climbs visual parents to the first TreeViewItem. It stops with null at the root or at
		/// any element that is neither Visual nor Visual3D, since VisualTreeHelper.GetParent
		/// accepts only those.
		/// </summary>
		static TreeViewItem VisualUpwardSearch(DependencyObject source)
		{
			while (source != null && !(source is TreeViewItem) && (source is Visual || source is Visual3D))
				source = VisualTreeHelper.GetParent(source);

			return source as TreeViewItem;
		}

		/// <summary>
		/// Same climb, but each step must yield a UIElement. It returns null once a parent is not a
		/// UIElement or the start element is null.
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

		/// <summary>
		/// The click must land inside a TreeViewItem, yet the node acted on is the TreeView's
		/// SelectedItem. Open is preferred; OpenReadOnly is the fallback.
		/// </summary>
		private void TreeView_MouseDoubleClick(object sender, MouseButtonEventArgs e)
		{
			DependencyObject source = e.OriginalSource as DependencyObject;
			if (source == null)
			{
				return;
			}

			TreeViewItem treeViewItem = VisualTreeUtils.FindParent<TreeViewItem>(source);

			if (treeViewItem == null)
			{
				return;
			}

			var nodeWithCommands = (sender as TreeView).SelectedItem as BaseTreeNodeWithCommandsVm;
			if (nodeWithCommands != null)
			{
				var defaultCommand = nodeWithCommands.ContextMenuItems.FirstOrDefault(cmi => cmi.ItemCommand != null && cmi.ItemCommand.CommandId == CommandId.Open);
				if (defaultCommand == null)
				{
					defaultCommand = nodeWithCommands.ContextMenuItems.FirstOrDefault(cmi => cmi.ItemCommand != null && cmi.ItemCommand.CommandId == CommandId.OpenReadOnly);
				}

				if (defaultCommand != null)
				{
					// A node with no Object runs the command only when it is an attachment,
					// passing its Attachment; any other such node stops here.
					if (nodeWithCommands.Object == null)
					{
						if (nodeWithCommands is AttachmentNodeVm)
						{
							var parameter = (nodeWithCommands as AttachmentNodeVm).Attachment;
							if (defaultCommand.ItemCommand.CanExecute(parameter))
							{
								defaultCommand.ItemCommand.Execute(parameter);
							}
						}

						return;
					}

					// If the command refuses the Object, the handler ends without trying Edit.
					if (defaultCommand.ItemCommand.CanExecute(nodeWithCommands.Object))
					{
						defaultCommand.ItemCommand.Execute(nodeWithCommands.Object);
						return;
					}
				}
				else if (nodeWithCommands.Object is Mapping || nodeWithCommands.Object is ProjectAttributesSource)
				{
					// Only when neither open command exists do Mapping and ProjectAttributesSource
					// nodes fall back to Edit.
					var editCommand = nodeWithCommands.ContextMenuItems.FirstOrDefault(cmi => cmi.ItemCommand != null && cmi.ItemCommand.CommandId == CommandId.Edit);
					if (editCommand != null && editCommand.ItemCommand.CanExecute(nodeWithCommands.Object))
					{
						editCommand.ItemCommand.Execute(nodeWithCommands.Object);
					}
				}

			}
		}

		/// <summary>
		/// Container from the latest Selected routed event; it is the drag source and the start
		/// point for every parent lookup below.
		/// </summary>
		private TreeViewItem _lastSelectedItem;
		private void treeView_ItemSelected(object sender, RoutedEventArgs e)
		{
			_lastSelectedItem = e.OriginalSource as TreeViewItem;
		}
		/// <summary>
		/// Left-button press position in locationTreeView coordinates, the origin for the 10-unit
		/// drag threshold.
		/// </summary>
		private Point _lastMouseDown;
		/// <summary>
		/// _draggedItem is set when a drag starts and _target is set by Drop; MouseMove clears both
		/// after a move on a different node.
		/// </summary>
		private TreeViewItem _draggedItem, _target;

		private void TreeView_MouseDown(object sender, MouseButtonEventArgs e)
		{
			if (e.ChangedButton == MouseButton.Left)
				_lastMouseDown = e.GetPosition(locationTreeView);
		}

		/// <summary>
		/// Climbs visual parents until it reaches the TreeViewItem or TreeView that holds the
		/// item's container.
		/// </summary>
		public ItemsControl GetTreeViewItemParent(TreeViewItem item)
		{
			if (item == null)
				return null;

			DependencyObject parent = VisualTreeHelper.GetParent(item);

			while (!(parent is TreeViewItem || parent is TreeView))
				parent = VisualTreeHelper.GetParent(parent);

			return parent as ItemsControl;
		}

		/// <summary>
		/// A drag starts only after the pointer leaves the press point by more than 10 units on
		/// either axis. For example, a press at (100,50) and a move to (105,61) start one because Y
		/// changed by 11. The parent object must allow moving child folders and the dragged node
		/// must hold a ProjectFolder. DoDragDrop blocks until the drop ends.
		/// </summary>
		private void treeView_MouseMove(object sender, MouseEventArgs e)
		{
			try
			{
				if (e.LeftButton == MouseButtonState.Pressed)
				{
					Point currentPosition = e.GetPosition(locationTreeView);

					if ((Math.Abs(currentPosition.X - _lastMouseDown.X) > 10.0) || (Math.Abs(currentPosition.Y - _lastMouseDown.Y) > 10.0))
					{
						var parent = GetTreeViewItemParent(_lastSelectedItem);
						if (parent == null)
						{
							return;
						}

						var parentViewModel = parent.DataContext as BaseTreeNodeVm;
						if (parentViewModel == null)
						{
							return;
						}

						if (!(parentViewModel.Object is IMovableChildFolders) ||
							!(parentViewModel.Object as IMovableChildFolders).CanMoveChlidFolders)
						{
							return;
						}

						_draggedItem = _lastSelectedItem;

						// Does not have a reference to a folder
						var viewModelRef = _draggedItem.DataContext as BaseTreeNodeVm;
						if (viewModelRef == null || !(viewModelRef.Object is ProjectFolder))
						{
							return;
						}

						if (_draggedItem != null)
						{
							DragDropEffects finalDropEffect = DragDrop.DoDragDrop(
												locationTreeView,
												_draggedItem,
												DragDropEffects.Move);

							// Move is reported only when Drop accepted a container and stored it
							// in _target. Dropping onto a node with the same DataContext does
							// nothing.
							if (finalDropEffect == DragDropEffects.Move)
							{
								if (_target != null)
								{
									if (_draggedItem.DataContext != _target.DataContext)
									{
										DropItem(_draggedItem, _target);
										_target = null;
										_draggedItem = null;
									}
								}
							}
						}
					}
				}
			}
			catch (Exception)
			{
				// Either no item was selected (when there was no selection)
				// Or no item was dragged
			}
		}

		/// <summary>
		/// Uses the same 10-unit threshold as MouseMove. A move is allowed onto a container that
		/// shares the dragged item's Parent or is that Parent, is not the item itself, and passes
		/// CanDropTo. Exceptions, such as a null container or no drag from this tree, are
		/// swallowed.
		/// </summary>
		private void treeView_DragOver(object sender, System.Windows.DragEventArgs e)
		{
			try
			{
				Point currentPosition = e.GetPosition(locationTreeView);

				if ((Math.Abs(currentPosition.X - _lastMouseDown.X) > 10.0) || (Math.Abs(currentPosition.Y - _lastMouseDown.Y) >
											10.0))
				{
					var currentTreeViewItem = GetNearestContainer(e.OriginalSource as UIElement);

					if ((currentTreeViewItem.Parent == _draggedItem.Parent || currentTreeViewItem == _draggedItem.Parent) &&
					_draggedItem != currentTreeViewItem && this.CanDropTo(currentTreeViewItem))
					{
						e.Effects = DragDropEffects.Move;
					}
					else
					{
						e.Effects = DragDropEffects.None;
					}
				}
				e.Handled = true;
			}
			catch (Exception)
			{ }
		}

		/// <summary>
		/// Same target test as DragOver but without the distance check, so the effect is set as
		/// soon as the pointer enters.
		/// </summary>
		private void treeView_DragEnter(object sender, System.Windows.DragEventArgs e)
		{
			try
			{
				var currentTreeViewItem = GetNearestContainer(e.OriginalSource as UIElement);
				if ((currentTreeViewItem.Parent == _draggedItem.Parent || currentTreeViewItem == _draggedItem.Parent) &&
					_draggedItem != currentTreeViewItem && this.CanDropTo(currentTreeViewItem))
				{
					e.Effects = DragDropEffects.Move;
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

		/// <summary>
		/// Clears the effect when the pointer leaves, so a stale Move is not kept.
		/// </summary>
		private void treeView_DragLeave(object sender, System.Windows.DragEventArgs e)
		{
			e.Effects = DragDropEffects.None;
			e.Handled = true;
		}

		/// <summary>
		/// Rules use the parent of _lastSelectedItem, not the target's parent. The source must be a
		/// ProjectFolder, and the target a ProjectFolder or the Project. Folders are matched by Id
		/// across the whole project.
		/// </summary>
		private bool CanDropTo(TreeViewItem targetItem)
		{
			var parent = GetTreeViewItemParent(_lastSelectedItem);
			if (parent == null)
			{
				return false;
			}

			var sourceVm = _draggedItem.DataContext as BaseTreeNodeVm;
			if (sourceVm == null ||
				!(sourceVm.Object is ProjectFolder))
			{
				return false;
			}

			var targetVm = targetItem.DataContext as BaseTreeNodeVm;
			if (targetVm == null ||
				(!(targetVm.Object is ProjectFolder) && !(targetVm.Object is PwdiProject.Project)))
			{
				return false;
			}

			var parentNodeVm = (parent as TreeViewItem).DataContext as BaseTreeNodeVm;
			if (parentNodeVm == null)
			{
				return false;
			}

			List<ProjectFolder> allFolders = this.ProjectBrowserViewModel.ProjectDocument.Project.GetAllFolders();

			ProjectFolder sourceObjFolder = allFolders.FirstOrDefault(f => f.Id == sourceVm.Object.Id);
			if (sourceObjFolder == null)
			{
				return false;
			}

			// Null when the target node is the project itself.
			ProjectFolder targetObjFolder = allFolders.FirstOrDefault(f => f.Id == targetVm.Object.Id);

			// If parent node is project node
			if (parentNodeVm.Object is PwdiProject.Project)
			{
				// Check folder target
				var folders = this.ProjectBrowserViewModel.ProjectDocument.Project.Folders;
				// Under the project node, a folder target requires both source and target among
				// the top-level Folders. A project target needs only the source to be top-level.
				if (targetObjFolder != null)
				{
					ProjectFolder sourceFolder = folders.FirstOrDefault(f => f.Id == sourceObjFolder.Id);
					ProjectFolder targetFolder = folders.FirstOrDefault(f => f.Id == targetObjFolder.Id);

					if (sourceFolder == null || targetFolder == null)
					{
						return false;
					}

					// Target is not child of project node
					if (-1 == folders.ToList().IndexOf(targetFolder))
					{
						return false;
					}
				}
				else // else check project node
				{
					// Source is not child of project node
					var sourceParentFolder = folders.FirstOrDefault(f => f.Id == sourceObjFolder.Id);
					if (sourceParentFolder == null)
					{
						return false;
					}
				}

				return true;
			}

			// If parent node is folder node
			if (parentNodeVm.Object is ProjectFolder)
			{
				// Under a folder node, any target folder found anywhere in the project is
				// accepted.
				return targetObjFolder != null;
			}

			return false;
		}

		/// <summary>
		/// Forwards the clicked hyperlink text to the view model unchanged.
		/// </summary>
		void PropertyPanel_HyperLinkClicked(string obj)
		{
			this.ProjectBrowserViewModel.OpenHyperlink(obj);
		}

		/// <summary>
		/// Only a true dialog result copies the saved MaxListSize to the recent list; cancel leaves
		/// it as it was.
		/// </summary>
		private void SettingsButton_Click(object sender, RoutedEventArgs e)
		{
			var settings = new SettingsControl(ProjectBrowserViewModel.MainWindow, ProjectBrowserViewModel.ProjectCanBeHostedOnShare);
			if (settings.ShowDialog() == true)
			{
				this.ProjectBrowserViewModel.RecentListViewModel.MaxListSize = Settings.Default.MaxListSize;
			}
		}

		/// <summary>
		/// Sets no drop effect for drags over this control and marks the event handled.
		/// </summary>
		private void projectControl_DragOver(object sender, System.Windows.DragEventArgs e)
		{
			e.Effects = DragDropEffects.None;
			e.Handled = true;
		}

		/// <summary>
		/// Starts from None and switches to Move only when a container is under the pointer and a
		/// drag from this tree is active. The move itself happens later, in MouseMove after
		/// DoDragDrop returns.
		/// </summary>
		private void treeView_Drop(object sender, System.Windows.DragEventArgs e)
		{
			try
			{
				e.Effects = DragDropEffects.None;
				e.Handled = true;

				TreeViewItem treeViewItem = GetNearestContainer(e.OriginalSource as UIElement);

				if (treeViewItem != null && _draggedItem != null)
				{
					_target = (TreeViewItem)treeViewItem;
					e.Effects = DragDropEffects.Move;
				}
			}
			catch (Exception)
			{ }
		}

		/// <summary>
		/// Returns false on a missing container or view model, a failed lock or an unknown source
		/// folder. Otherwise it returns true, even when the move call reports no change.
		/// </summary>
		private bool DropItem(TreeViewItem _sourceItem, TreeViewItem _targetItem)
		{
			var parent = GetTreeViewItemParent(_lastSelectedItem);
			if (parent == null)
			{
				return false;
			}

			var sourceVm = _sourceItem.DataContext as BaseTreeNodeVm;
			if (sourceVm == null)
			{
				return false;
			}

			var targetVm = _targetItem.DataContext as BaseTreeNodeVm;
			if (targetVm == null)
			{
				return false;
			}

			var parentNodeVm = (parent as TreeViewItem).DataContext as BaseTreeNodeVm;
			if (parentNodeVm == null)
			{
				return false;
			}

			bool updateProject = false;
			// The using blocks dispose in reverse order: the locker is released first, then the
			// logger, then the command state.
			using (new InCommandState(this.ProjectBrowserViewModel))
			using (new ScopesLogger())
			using (ProjectLocker locker = new ProjectLocker(this.ProjectBrowserViewModel.ProjectDocument))
			{
				if (!locker.Locked)
				{
					// A failed lock shows an error box and aborts before any folder is touched.
					Ump.Provider.MsgBox(LocalizedStrings.FolderNodeViewModel_CreateFolderCmdExecute_Cannot_lock_project,
						LocalizedStrings.FolderNodeViewModel_SynchroniseCmdExecute_Synchonise,
						MessageBoxButton.OK,
						MessageBoxImage.Error);
					return false;
				}

				List<ProjectFolder> allFolders = this.ProjectBrowserViewModel.ProjectDocument.Project.GetAllFolders();

				ProjectFolder sourceObjFolder = allFolders.FirstOrDefault(f => f.Id == sourceVm.Object.Id);
				if (sourceObjFolder == null)
				{
					return false;
				}

				ProjectFolder targetObjFolder = allFolders.FirstOrDefault(f => f.Id == targetVm.Object.Id);

				IMovableChildFolders newParentObj = null;
				// Under the project node the project is the new parent, and targetObjFolder stays
				// null when the target is the project node.
				if (parentNodeVm.Object is PwdiProject.Project)
				{
					newParentObj = this.ProjectBrowserViewModel.ProjectDocument.Project;
				}
				else
				{
					newParentObj = allFolders.FirstOrDefault(f => f.Id == parentNodeVm.Object.Id);
					if (targetObjFolder == null)
					{
						return false;
					}

					// Dropping onto the parent folder itself passes null as the folder to insert
					// before.
					if (parentNodeVm.Object.Id == targetObjFolder.Id)
					{
						targetObjFolder = null;
					}
				}

				if (newParentObj.MoveChlidFolderBefore(sourceObjFolder, targetObjFolder))
				{
					// NeedUpdate is set only after a move that reports success, before the locker
					// is disposed.
					locker.NeedUpdate = true;

					if (parentNodeVm.Object is PwdiProject.Project)
					{
						updateProject = true;
					}
					else
					{
						this.ProjectBrowserViewModel.Update(parentNodeVm.Object as IWithParentFolder);
					}
				}
			}

			// The full reload runs only after the using blocks have exited, so the project lock is
			// already released.
			if (updateProject)
			{
				this.ProjectBrowserViewModel.ReloadCmdExecute(null);
			}

			return true;
		}
	}
}
