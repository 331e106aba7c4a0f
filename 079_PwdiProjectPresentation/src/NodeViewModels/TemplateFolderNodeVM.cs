/*
 * Shows a project folder as a node in a folder tree editor that works through a ProjectInfoVm
 * instead of a project holder. Child nodes are built lazily and only for folders whose role is
 * Folder. The add and exclude menu commands call ProjInfo first, then patch this node's or the
 * parent's child collection directly.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using ProjectWise.Integrations.Common;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation.Mappings;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.ProjectEditors;
using PwdiProjectPresentation.ProjectPresentation;

namespace PwdiProjectPresentation.NodeViewModels
{
    public class TemplateFolderNodeVM : FolderNodeViewModel
    {
        private ProjectInfoVm ProjInfo { get; set; }
        private ProjectFolder Pfolder
        {
            get
            {
                return Object as ProjectFolder;
            }
        }

        /// <summary>
        /// The base gets null for the project holder; folder edits go through ProjInfo instead.
        /// </summary>
        public TemplateFolderNodeVM(BaseTreeNodeWithCommandsVm parent, ProjectInfoVm pi, ProjectFolder pfolder) : base(parent,pfolder,null)
        {
            ProjInfo = pi;
        }

        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                if (_children == null)
                {
                    _children = new ObservableCollection<BaseTreeNodeVm>(); 
                    // Folders with any other role keep an empty child list.
                    if (Pfolder.FolderRole == FolderRole.Folder)
                    {
                        foreach (var folder in Pfolder.Folders)
                        {
                            _children.Add(new TemplateFolderNodeVM(this, ProjInfo, folder));
                        }
                    }
                }

                return _children;
            }
        }

        protected override void UpdateContextMenu()
        {
            List<ContextMenuItem> cmi = new List<ContextMenuItem>();
            // Each item is added only if its can-execute check is true when the menu is built.
            if (CanExecCreateLocation(null))
                cmi.Add(new ContextMenuItem() { Name = LocalizedStrings.AddFolder, Parameter = Object, ItemCommand = new ObservableCommand(CanExecCreateLocation, ExecCreateLocation, Object, CommandId.CreateLocation)});
            if (CanExecRemoveLocation(null))
                cmi.Add(new ContextMenuItem() { Name = LocalizedStrings.ExcludeFolder, Parameter = Object, ItemCommand = new ObservableCommand(CanExecRemoveLocation, ExecRemoveLocation, Object, CommandId.CreateFolder) });
            _contextMenuItems = cmi;
            // The replaced menu is announced so bound views pick it up.
            OnPropertyChanged(PropertySupport.ExtractPropertyName(() => ContextMenuItems));
        }

        public void ExecCreateLocation(object parameter)
        {
            // Children is read first so that the lazy list exists before the new node is added.
            var children = Children;
            ProjectFolder new_folder = ProjInfo.AddFolder(Pfolder);
            // A null result means no folder was added, so the tree is left unchanged.
            if (new_folder != null)
            {
                children.Add(new TemplateFolderNodeVM(this, ProjInfo, new_folder));
            }
        }

        public bool CanExecCreateLocation(object parameter)
        {
            return (Pfolder.FolderRole == FolderRole.Folder);
        }

        public void ExecRemoveLocation(object parameter)
        {
            if( ProjInfo.RemoveFolder(Pfolder))
            {
                // Finds this node in the parent's children by comparing the wrapped folder
                // reference.
                var parent_node = parent._children.FirstOrDefault(vm => vm.Object == Pfolder);
                if (parent_node != null)
                    parent._children.Remove(parent_node);
            }
        }

        public bool CanExecRemoveLocation(object parameter)
        {
            // Always true, so the exclude item is shown on every template folder node.
            return true;
        }
    }
}
