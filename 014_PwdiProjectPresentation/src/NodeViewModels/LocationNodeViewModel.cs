/*
 * Represents one location in the tree. Its only child is an attachments node, created on first
 * read. The context menu has Rename and Delete. Deleting removes the location from the project and
 * from whichever parent asset and parent zone it has.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using PwdiProject;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.NodeViewModels
{
	public class LocationNodeViewModel : BaseTreeNodeWithCommandsVm
	{
		private Location Location
		{
			get { return Object as Location; }
		}

		public LocationNodeViewModel(BaseTreeNodeWithCommandsVm parent, Location l, IProjectHolder ph) :
			base(parent, l, ph)
		{
			Image = "/PwdiProjectPresentation;component/Images/location.png";
		}

		public override ObservableCollection<BaseTreeNodeVm> Children
		{
			get
			{
				// Created on first access and kept, so repeated reads return the same collection.
				if (_children == null)
				{
					_children = new ObservableCollection<BaseTreeNodeVm>();
					_children.Add(new AttachmentsNodeVm(this, Location, _ph));
				}

				return _children;
			}
		}

		protected override void UpdateContextMenu()
		{
			// Rebuilt on every call; both entries pass the location as parameter before the base
			// adds its part.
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
						                       }};
			base.UpdateContextMenu();
		}

		protected override bool HandleDeleteThisItem()
		{
			// Project removal is unconditional; the parent links are then checked one by one.
			_ph.ProjectDocument.Project.Remove(Location);
			if (Location.ParentAsset != null)
			{
				Location.ParentAsset.Remove(Location);
			}
			// Checked separately from the asset, so a location holding both links is detached from
			// both, and one holding neither is only removed from the project.
			if (Location.ParentZone != null)
			{
				Location.ParentZone.Remove(Location);
			}
			// Always reports success; removal results are not checked.
			return true;
		}
	}
}
