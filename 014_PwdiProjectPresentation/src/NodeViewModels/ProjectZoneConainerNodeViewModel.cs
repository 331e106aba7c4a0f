/*
 * Shows the project-wide zones as a tree node. The constructor builds one node per project zone.
 * The single Create entry locks the project, asks for a name and, on confirmation, tracks the
 * feature. It then adds the zone to the project, appends a child node and raises a Children
 * change. UpdateChildren reconciles the nodes with Project.Zones.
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
	public class ProjectZoneConainerNodeViewModel : BaseTreeNodeWithCommandsVm
	{
		public ProjectZoneConainerNodeViewModel(BaseTreeNodeWithCommandsVm parent, Project p, IProjectHolder ph) :
			base(parent, p, ph)
		{
			Name = LocalizedStrings.AssetZoneConainerNodeViewModel_AssetZoneConainerNodeViewModel_Zones;
			Image = "/PwdiProjectPresentation;component/Images/zone.png";
			// Children are built eagerly from Project.Zones, so the Children getter just returns
			// the field.
			_children =
				new ObservableCollection<BaseTreeNodeVm>(
					Project.Zones.Select(z => new ZoneNodeViewModel(this, z, _ph)));
		}

		private Project Project
		{
			get { return Object as Project; }
		}

		public override ObservableCollection<BaseTreeNodeVm> Children
		{
			get { return _children; }
		}

		protected override void UpdateContextMenu()
		{
			// Rebuilt on every call with one Create entry that passes null as the command
			// parameter, then handed to the base.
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
					// If the lock fails, an error box is shown and the method returns before
					// anything is made.
					if (!projectLocker.Locked)
					{
						Ump.Provider.MsgBox(
								LocalizedStrings.ZoneNodeViewModel_CreateLocationCmdExecute_Cannot_lock_project,
								LocalizedStrings.AssetZoneConainerNodeViewModel_CreateCmdExecute_Create_Zone,
								MessageBoxButton.OK, MessageBoxImage.Hand);
						return;
					}
					var z = new Zone();
					var renameWindow = new RenameWindow {Title = LocalizedStrings.ProjectZoneConainerNodeViewModel_CreateCmdExecute_Create_Zone, DataContext = z};
					// Any result other than true leaves the new zone unattached.
					if (renameWindow.ShowDialog() == true)
					{
						_ph.ProjectDocManager.TrackFeature(FeatureTrackingIds.CreateAsset);
						// Added only to the project, not to any asset, so the zone has no parent
						// asset set on this path.
						Project.Add(z);
						// The constructor always fills the field; this only covers a field that
						// was cleared.
						if (_children == null)
							_children = new ObservableCollection<BaseTreeNodeVm>();
						_children.Add(new ZoneNodeViewModel(this, z, _ph));
						// Set only after a confirmed dialog, so a cancelled creation leaves it
						// false.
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
			// Reconciles the child nodes against the project's current Zones through the shared
			// generic helper.
			this.UpdateChildren<ZoneNodeViewModel, Zone>(actualObjects, Project.Zones);
		}
	}
}
