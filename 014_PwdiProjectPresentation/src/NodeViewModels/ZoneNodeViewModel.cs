/*
 * Represents one zone in the tree. On first read, Children lists a location node for each of the
 * zone's locations, followed by an attachments node. The context menu offers Rename, Delete and
 * Add location. Adding a location locks the project, asks for a name, and on confirmation attaches
 * the location to the project and the zone. It then appends a node only if the children were
 * already built. Deleting removes the zone from the project and its parent asset, and removes its
 * locations from the project.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using PwdiProject;
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.FeatureTracking;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.NodeViewModels
{
	public class ZoneNodeViewModel : BaseTreeNodeWithCommandsVm
	{
		public ZoneNodeViewModel(BaseTreeNodeWithCommandsVm parent, Zone z, IProjectHolder ph) :
			base(parent, z, ph)
		{
			Image = "/PwdiProjectPresentation;component/Images/zone.png";
		}

		private Zone Zone
		{
			get { return Object as Zone; }
		}

		public override ObservableCollection<BaseTreeNodeVm> Children
		{
			get
			{
				// Built lazily on first read. Location nodes come first and the attachments node
				// is appended last, so for a zone with two locations the list is location,
				// location, attachments.
				if (_children == null)
				{
					_children =
						new ObservableCollection<BaseTreeNodeVm>(
							Zone.Locations.Select(l => new LocationNodeViewModel(this, l, _ph)));
					_children.Add(new AttachmentsNodeVm(this, Zone, _ph));
				}

				return _children;
			}
		}

		protected override void UpdateContextMenu()
		{
			// Rebuilt on every call with three entries that all pass the zone as parameter, then
			// handed to the base.
			_contextMenuItems = new List<ContextMenuItem>
				                    {new ContextMenuItem
					                    {
						                    Name = LocalizedStrings.ZoneNodeViewModel_UpdateContextMenu_Rename___,
						                    Parameter = Object,
						                    ItemCommand = new ObservableCommand(RenameCmdCanExecute, RenameCmdExecute, Object, CommandId.Rename)
					                    }, new ContextMenuItem
						                       {
							                       Name = PwdiProjectPresentation.LocalizedStrings.ZoneNodeViewModel_UpdateContextMenu_Delete,
							                       Parameter = Object,
							                       ItemCommand =
								                       new ObservableCommand(DeleteCmdCanExecute, DeleteCmdExecute, Object, CommandId.Delete)
						                       }, new ContextMenuItem
							                          {
								                          Name = LocalizedStrings.ZoneNodeViewModel_UpdateContextMenu_Add_location___,
								                          Parameter = Object,
								                          ItemCommand =
									                          new ObservableCommand(CreateLocationCanExecute, CreateLocationCmdExecute, Object,
									                                                CommandId.CreateLocation)
							                          }};
			base.UpdateContextMenu();
		}

		/// <summary>
		/// Follows the same lock, dialog and add sequence as the container nodes, with the zone as
		/// the new location's owner.
		/// </summary>
		public void CreateLocationCmdExecute(object parameter)
		{
			using (var scope = new ScopesLogger())
			{
				using (var projectLocker = new ProjectLocker(_ph.ProjectDocument))
				{
					// When the lock is refused, an error box is shown and nothing is created.
					if (!projectLocker.Locked)
					{
						Ump.Provider.MsgBox(
								LocalizedStrings.ZoneNodeViewModel_CreateLocationCmdExecute_Cannot_lock_project,
								LocalizedStrings.ZoneNodeViewModel_CreateLocationCmdExecute_Create_Location,
								MessageBoxButton.OK, MessageBoxImage.Hand);
						return;
					}
					var l = new Location();
					var renameWindow = new RenameWindow {Title = LocalizedStrings.ZoneNodeViewModel_CreateLocationCmdExecute_Create_Location, DataContext = l};
					// Only an explicit true continues; a cancelled dialog leaves the new Location
					// unattached.
					if (renameWindow.ShowDialog() == true)
					{
						_ph.ProjectDocManager.TrackFeature(FeatureTrackingIds.CreateAsset);
						_ph.ProjectDocument.Project.Add(l);
						// Adding to the zone first means that if the node was never expanded, the
						// first read of Children builds the list from Zone.Locations, new location
						// included.
						Zone.Add(l);
						// When the children already exist, the new node is appended after the
						// attachments node rather than before it.
						if (_children != null)
							_children.Add(new LocationNodeViewModel(this, l, _ph));
						// Reached only on a confirmed dialog, so the flag stays unset on cancel.
						projectLocker.NeedUpdate = true;
						OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
					}
				}
			}
		}

		public bool CreateLocationCanExecute(object parameter)
		{
			return true;
		}

		protected override bool HandleDeleteThisItem()
		{
			// The zone is removed from the project before any other step.
			_ph.ProjectDocument.Project.Remove(Zone);
			// Only a zone attached to an asset is detached from it; a project-level zone skips
			// this.
			if (Zone.ParentAsset != null)
			{
				Zone.ParentAsset.Remove(Zone);
			}
			// Each location is removed from the project, but the zone's own Locations list is left
			// as it is.
			foreach (var location in Zone.Locations)
			{
				_ph.ProjectDocument.Project.Remove(location);
			}
			// Always reports success; no removal result is checked.
			return true;
		}
	}
}
