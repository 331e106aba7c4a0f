/*
 * Represents one level in the tree. Its only child is an attachments node, made when Children is
 * first read. The context menu has Rename and Delete. Deleting removes the level from the project
 * and, if it has a parent asset, from that asset too.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using PwdiProject;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.NodeViewModels
{
	public class LevelNodeViewModel : BaseTreeNodeWithCommandsVm
	{
		private Level Level
		{
			get { return Object as Level; }
		}

		public LevelNodeViewModel(BaseTreeNodeWithCommandsVm parent, PwdiProject.Level a, IProjectHolder ph) :
			base(parent, a, ph)
		{
			Image = "/PwdiProjectPresentation;component/Images/level.png";
		}

		public override ObservableCollection<BaseTreeNodeVm> Children
		{
			get
			{
				// Built lazily once; after that the same one-item collection is returned.
				if (_children == null)
				{
					_children = new ObservableCollection<BaseTreeNodeVm>();
					_children.Add(new AttachmentsNodeVm(this, Level, _ph));
				}

				return _children;
			}
		}

		protected override void UpdateContextMenu()
		{
			// Rebuilt on every call with Rename and Delete entries that both carry the level as
			// parameter, then passed to the base.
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
			// The project removal happens whether or not the level has a parent asset.
			_ph.ProjectDocument.Project.Remove(Level);
			// A level without a parent asset only needs the project removal above.
			if (Level.ParentAsset != null)
			{
				Level.ParentAsset.Remove(Level);
			}
			// Always reports success to the caller.
			return true;
		}
	}
}
