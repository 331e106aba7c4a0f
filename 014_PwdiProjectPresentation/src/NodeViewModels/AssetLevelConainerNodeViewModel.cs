/*
 * Shows an asset's levels as a tree node. The constructor builds one level child node for each
 * level the asset already has. The context menu offers a single Create entry. Creating a level
 * takes a project lock and asks for a name in a modal dialog. Only when the dialog is confirmed is
 * the level added to both the project and the asset, a child node appended, the locker flagged and
 * a Children change raised. UpdateChildren resyncs the child nodes against the asset's current
 * levels.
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
	public class AssetLevelConainerNodeViewModel : BaseTreeNodeWithCommandsVm
	{
		public AssetLevelConainerNodeViewModel(BaseTreeNodeWithCommandsVm parent, Asset asset, IProjectHolder ph) :
			base(parent, asset, ph)
		{
			Name = LocalizedStrings.AssetLevelConainerNodeViewModel_AssetLevelConainerNodeViewModel_Levels;
			Image = "/PwdiProjectPresentation;component/Images/level.png";
			// Children are filled here in the constructor rather than on first read, so the
			// Children getter can hand back the field as is.
			_children =
				new ObservableCollection<BaseTreeNodeVm>(
					Asset.Levels.Select(z => new LevelNodeViewModel(this, z, _ph)));
		}

		private Asset Asset
		{
			// The same node object is bound as this container's Object, so the cast gives the
			// asset whose levels are listed.
			get { return Object as Asset; }
		}

		public override ObservableCollection<BaseTreeNodeVm> Children
		{
			get { return _children; }
		}

		protected override void UpdateContextMenu()
		{
			// The list is rebuilt from scratch on each call and then handed to the base
			// implementation. Its one Create entry is passed null as the command parameter.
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
					// If the lock cannot be taken, the user gets an error box and the method
					// returns before any level is made.
					if (!projectLocker.Locked)
					{
						Ump.Provider.MsgBox(
								LocalizedStrings.ZoneNodeViewModel_CreateLocationCmdExecute_Cannot_lock_project,
								LocalizedStrings.AssetLevelConainerNodeViewModel_CreateCmdExecute_Create_Level,
								MessageBoxButton.OK, MessageBoxImage.Hand);
						return;
					}
					var z = new Level();
					var renameWindow = new RenameWindow {Title = LocalizedStrings.AssetLevelConainerNodeViewModel_CreateCmdExecute_Create_Level, DataContext = z};
					// ShowDialog yields a nullable bool, so only an explicit true counts.
					// Cancelling or closing the dialog drops the unnamed level without attaching
					// it anywhere.
					if (renameWindow.ShowDialog() == true)
					{
						_ph.ProjectDocManager.TrackFeature(FeatureTrackingIds.CreateAsset);
						// The level is registered with the project and also attached to the asset,
						// so both lists hold it.
						_ph.ProjectDocument.Project.Add(z);
						Asset.Add(z);
						// Guards against a null field even though the constructor always fills it.
						if (_children == null)
							_children = new ObservableCollection<BaseTreeNodeVm>();
						_children.Add(new LevelNodeViewModel(this, z, _ph));
						// Set only on the confirmed path, so a cancelled dialog leaves the flag
						// unset when the locker is disposed.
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
			// Hands the asset's current Levels to the shared generic helper as the list to
			// reconcile against.
			this.UpdateChildren<LevelNodeViewModel, Level>(actualObjects, Asset.Levels);
		}
	}
}
