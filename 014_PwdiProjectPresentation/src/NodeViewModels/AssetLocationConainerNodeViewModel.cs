/*
 * Shows an asset's locations as a tree node. It follows the same pattern as the level and zone
 * containers: child nodes are built up front from the asset's locations, and a single Create entry
 * sits in the menu. Creating a location locks the project and asks for a name in a modal dialog.
 * On confirmation the location is added to the project and the asset, a child node is appended,
 * and a Children change is raised. UpdateChildren reconciles the nodes with Asset.Locations.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Collections.ObjectModel;
using System.Windows;
using PwdiProject;
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.FeatureTracking;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.NodeViewModels
{
	public class AssetLocationConainerNodeViewModel : BaseTreeNodeWithCommandsVm
	{
		public AssetLocationConainerNodeViewModel(BaseTreeNodeWithCommandsVm parent, Asset asset, IProjectHolder ph) :
			base(parent, asset, ph)
		{
			Name = LocalizedStrings.AssetLocationConainerNodeViewModel_AssetLocationConainerNodeViewModel_Locations;
			Image = "/PwdiProjectPresentation;component/Images/location.png";
			// Child nodes are created eagerly for every location already on the asset, so the
			// getter below never has to build them.
			_children =
				new ObservableCollection<BaseTreeNodeVm>(
					Asset.Locations.Select(z => new LocationNodeViewModel(this, z, _ph)));
		}

		private Asset Asset
		{
			get { return Object as Asset; }
		}

		public override ObservableCollection<BaseTreeNodeVm> Children
		{
			get { return _children; }
		}

		protected override void UpdateContextMenu()
		{
			// The menu is rebuilt on each call with one Create entry whose command carries a null
			// parameter, then passed to the base.
			_contextMenuItems = new List<ContextMenuItem>
				                    {new ContextMenuItem
					                    {
						                    Name = LocalizedStrings.AssetZoneConainerNodeViewModel_UpdateContextMenu_Create___,
						                    Parameter = Object,
						                    ItemCommand = new ObservableCommand(CreateCmdCanExecute, CreateCmdExecute, null, CommandId.Create)
					                    }};
			base.UpdateContextMenu();
		}

		public virtual void CreateCmdExecute(object parameter)
		{
			using (var scope = new ScopesLogger())
			{
				using (var projectLocker = new ProjectLocker(_ph.ProjectDocument))
				{
					// Without the lock, an error box is shown and nothing is created or changed.
					if (!projectLocker.Locked)
					{
						Ump.Provider.MsgBox(
								LocalizedStrings.ZoneNodeViewModel_CreateLocationCmdExecute_Cannot_lock_project,
								LocalizedStrings.ZoneNodeViewModel_CreateLocationCmdExecute_Create_Location,
								MessageBoxButton.OK, MessageBoxImage.Hand);
						return;
					}
					var l = new Location();
					var renameWindow = new RenameWindow {Title = LocalizedStrings.AssetLocationConainerNodeViewModel_CreateCmdExecute_Create_Location, DataContext = l};
					// Only an explicit true from the dialog continues; otherwise the new Location
					// is simply discarded.
					if (renameWindow.ShowDialog() == true)
					{
						// Unlike the level and zone containers, this path does not call
						// TrackFeature before adding.
						_ph.ProjectDocument.Project.Add(l);
						Asset.Add(l);
						// The constructor already fills the field, so this only matters if it were
						// ever cleared.
						if (_children == null)
							_children = new ObservableCollection<BaseTreeNodeVm>();
						_children.Add(new LocationNodeViewModel(this, l, _ph));
						// Stays false on the cancel path because it is only reached after a
						// confirmed dialog.
						projectLocker.NeedUpdate = true;
						OnPropertyChanged(PropertySupport.ExtractPropertyName(() => Children));
					}
				}
			}
		}

		public virtual bool CreateCmdCanExecute(object parameter)
		{
			return true;
		}

		public override void UpdateChildren(Dictionary<Guid, NamedObject> actualObjects)
		{
			// Reconciles the child nodes with the asset's current Locations through the shared
			// generic helper.
			this.UpdateChildren<LocationNodeViewModel, Location>(actualObjects, Asset.Locations);
		}
	}
}
