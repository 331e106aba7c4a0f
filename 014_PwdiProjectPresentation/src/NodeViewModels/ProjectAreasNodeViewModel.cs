/*
 * Represents the project root in the tree. On first read it builds three containers (assets, zones
 * and locations), each bound to the project. Its menu has a single Properties entry, and
 * EditorDialog supplies a properties window for the project.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows;
using PwdiProject;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.NodeViewModels
{
	public class ProjectAreasNodeViewModel : BaseTreeNodeWithCommandsVm
	{
		public ProjectAreasNodeViewModel(BaseTreeNodeWithCommandsVm parent, Project p, IProjectHolder ph) :
			base(parent, p, ph)
		{
			Image = "/PwdiProjectPresentation;component/Images/project.png";
		}

		private Project Project
		{
			get { return Object as Project; }
		}

		/// <summary>
		/// A new window is created on every read. Its title is formatted with the project's current
		/// name, and it is bound directly to the project.
		/// </summary>
		protected override Window EditorDialog
		{
			get
			{
				return new ProjectPropertiesWindow
					       {
						       Title = String.Format(LocalizedStrings.ProjectAreasNodeViewModel_EditorDialog_Project___0___Properties, Project.Name),
						       DataContext = Project
					       };
			}
		}

		public override ObservableCollection<BaseTreeNodeVm> Children
		{
			get
			{
				// Built once on first read, with assets first, then zones, then locations.
				if (_children == null)
				{
					_children = new ObservableCollection<BaseTreeNodeVm>
						            {new ProjectAssetConainerNodeViewModel(this, Project, _ph),
									 new ProjectZoneConainerNodeViewModel(this, Project, _ph),
									 new ProjectLocationConainerNodeViewModel(this, Project, _ph)
						                        };
				}

				return _children;
			}
		}

		protected override void UpdateContextMenu()
		{
			// The Properties entry reuses the rename can-execute and execute handlers but uses the
			// Properties command id.
			_contextMenuItems = new List<ContextMenuItem>
				                    {new ContextMenuItem
					                    {
						                    Name = LocalizedStrings.ProjectAreasNodeViewModel_UpdateContextMenu_Properties___,
						                    Parameter = Object,
						                    ItemCommand = new ObservableCommand(RenameCmdCanExecute, RenameCmdExecute, Object, CommandId.Properties)
					                    }};
			base.UpdateContextMenu();
		}
	}
}
