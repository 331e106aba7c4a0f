/*
 * Represents one asset in the project tree. The first time Children is read, it builds four fixed
 * child nodes: zone, level and location containers plus an attachments node. Each of these is
 * bound to the same asset. The context menu offers Rename and Delete. When an asset is deleted,
 * the asset and everything hanging under it is removed from the project's lists.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using PwdiProject;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.FeatureTracking;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.NodeViewModels
{
	public class AssetNodeViewModel : BaseTreeNodeWithCommandsVm
	{
		public AssetNodeViewModel(BaseTreeNodeWithCommandsVm parent, Asset a, IProjectHolder ph) :
			base(parent, a, ph)
		{
			Image = "/PwdiProjectPresentation;component/Images/stock.png";
		}

		private Asset Asset
		{
			get { return Object as Asset; }
		}

		public override ObservableCollection<BaseTreeNodeVm> Children
		{
			get
			{
				// Built lazily on first read and then reused. The order of the four entries is the
				// order they appear under the asset.
				if (_children == null)
				{
					_children = new ObservableCollection<BaseTreeNodeVm>
						            {
							            new AssetZoneConainerNodeViewModel(this, Asset, _ph),
							            new AssetLevelConainerNodeViewModel(this, Asset, _ph),
							            new AssetLocationConainerNodeViewModel(this, Asset, _ph),
							            new AttachmentsNodeVm(this, Asset, _ph)
						            };
				}

				return _children;
			}
		}

		protected override void UpdateContextMenu()
		{
			// Both entries pass the asset itself as the parameter, both to the menu item and to
			// the command.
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
			// Removes the asset from the project first, then its locations, levels and zones. The
			// asset's own collections are read afterwards and are not emptied here.
			_ph.ProjectDocument.Project.Remove(Asset);
			foreach (Location location in Asset.Locations)
			{
				_ph.ProjectDocument.Project.Remove(location);
			}
			foreach (Level level in Asset.Levels)
			{
				_ph.ProjectDocument.Project.Remove(level);
			}
			// Each zone's locations are removed from the project before the zone itself, so
			// locations reached only through a zone are removed as well.
			foreach (Zone zone in Asset.Zones)
			{
				foreach (var location in zone.Locations)
				{
					_ph.ProjectDocument.Project.Remove(location);
				}
				_ph.ProjectDocument.Project.Remove(zone);
			}
			// Always reports success; no removal result is checked.
			return true;
		}
	}
}
