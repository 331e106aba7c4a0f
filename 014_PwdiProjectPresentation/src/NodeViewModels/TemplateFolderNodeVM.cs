/*
 * Tree nodes for choosing folders in a project template, each one wrapping a ProjectFolder and
 * delegating changes to a shared ProjectInfoVm. The base class is given no project holder; every
 * node passes the same ProjectInfoVm down to the children it creates. Adding a folder appends a
 * new node under the current one. Removing a folder makes the node delete itself from its parent's
 * child collection.
 */
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using PwdiProjectPresentation.Messages;
using PwdiProjectPresentation.Util;
using PwdiProject;
using System.Collections.ObjectModel;
using System;
using PwdiProjectPresentation.ProjectEditors;
using PwdiProjectPresentation.AttributeMaps;
using PwdiProjectPresentation.ProjectPresentation;
using PwdiProjectPresentation.ProjectSchedule;
using PwdiProjectPresentation.Editors;
using PwdiProjectPresentation.FeatureTracking;
using System.Windows.Threading;
using PwdiProjectPresentation.Pages;
using System.Windows.Controls;
using PwdiProjectPresentation.ProjectPresentation.NodeViewModels;
using PwdiProjectPresentation.Log;
using PwdiProjectPresentation.Util.Stopwatch;


namespace PwdiProjectPresentation.NodeViewModels
{
    public class TemplateFolderNodeVM : FolderNodeViewModel
    {
        private ProjectInfoVm ProjInfo { get; set; }

        private ProjectFolder Pfolder { get { return this.Object as ProjectFolder; } }

        /// <summary>
        /// The project holder passed to the base is null. Folder changes go through ProjectInfoVm
        /// instead.
        /// </summary>
        public TemplateFolderNodeVM(BaseTreeNodeWithCommandsVm parent, ProjectInfoVm pi, ProjectFolder pfolder)
            : base(parent, pfolder, null)
        {
            ProjInfo = pi;
        }

        /// <summary>
        /// Built lazily, once. A non-generic folder still gets an empty, non-null collection.
        /// </summary>
        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                if (_children == null)
                {
                    _children = new ObservableCollection<BaseTreeNodeVm>();
                    if (Pfolder.FolderRole == FolderRole.generic) // just generic folders
                    {
                        foreach (var pfolder in Pfolder.Folders)
                        {
                            _children.Add(new TemplateFolderNodeVM(this, ProjInfo, pfolder));
                        }
                    }

                }
                return _children;
            }
        }

        /// <summary>
        /// The menu is rebuilt from the current folder role. "Add folder" appears only for generic
        /// folders, and "Exclude folder" appears always. The change notification is raised here
        /// directly.
        /// </summary>
        protected override void UpdateContextMenu()
        {
            var menuItems = new List<ContextMenuItem>();
            if (CanExecCreateLocation(null))
            {
                menuItems.Add(
                    new ContextMenuItem()
                    {
                        Name = LocalizedStrings.AddFolder,
                        Parameter = Object,
                        ItemCommand = new ObservableCommand(this.CanExecCreateLocation, ExecCreateLocation, Object, CommandId.CreateLocation)
                    });
            }
            if (CanExecRemoveLocation(null))
            {
                menuItems.Add(
                    new ContextMenuItem()
                    {
                        Name = LocalizedStrings.ExcludeFolder,
                        Parameter = Object,
                        ItemCommand = new ObservableCommand(this.CanExecRemoveLocation, ExecRemoveLocation, Object, CommandId.CreateFolder)
                    });

            }
            _contextMenuItems = menuItems;
            this.OnPropertyChanged(PropertySupport.ExtractPropertyName(() => this.ContextMenuItems));
        }


        /// <summary>
        /// Children is read first so that the lazy collection exists before the new node is
        /// appended. A null result from AddFolder adds nothing.
        /// </summary>
        public void ExecCreateLocation(object parameter)
        {
            var children = Children;
            var f = ProjInfo.AddFolder(Pfolder);
            if (f != null)
            {
                children.Add(new TemplateFolderNodeVM(this, ProjInfo, f));
            }
        }

        public bool CanExecCreateLocation(object parameter)
        {
            return this.Pfolder.FolderRole == FolderRole.generic;
        }

        /// <summary>
        /// The node is removed from the UI only when ProjectInfoVm reports success. It finds itself
        /// in the parent's collection by matching the wrapped folder.
        /// </summary>
        public void ExecRemoveLocation(object parameter)
        {
            if (ProjInfo.RemoveFolder(Pfolder))
            {
                var child = parent._children.FirstOrDefault((vm) => vm.Object == this.Pfolder);
                if (child != null)
                {
                    parent._children.Remove(child);
                }
            }

        }

        public bool CanExecRemoveLocation(object parameter)
        {
            return true;
        }


    }
}
