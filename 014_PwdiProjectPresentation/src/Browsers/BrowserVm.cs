/*
 * Holds the state behind a project tree browser: option flags set by the caller, the selected
 * node, a lazily built root, and texts for the hint and the disk button. Root builds one expanded
 * ProjectNodeVm the first time it is read after Project is set, and keeps it afterwards. Setting
 * SelectedNode raises change notices for both SelectedNode and CanSelect, so controls bound to
 * either refresh together. HaveSelectionHint reads Root and caches its answer on first read.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using PwdiProject;
using PwdiProjectPresentation.NodeViewModels;
using PwdiProjectPresentation.ProjectPresentation;
using DataFolder = PwdiProject.Folder;

namespace PwdiProjectPresentation.Browsers
{
    public class BrowserVm : PropertyObservable
    {
        private BrowserNodeVm _selectedNode;

        public BrowserVm()
        {
            // OnlyMappedAllowed starts true; a caller has to clear it explicitly.
            OnlyMappedAllowed = true;
        }

        public bool ShowProjectItems { get; set; }

        public bool OnlyMappedAllowed { get; set; }

        public bool OnlyItemsSelectable { get; set; }

        public bool SelectedItemIsDestination { get; set; }

        public List<FolderRole> AllowedFolderRoles { get; set; }

        public bool CanOpenFromDisk { get; set; }

        public Project Project { get; set; }

        public BrowserNodeVm SelectedNode
        {
            set
            {
                _selectedNode = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SelectedNode));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSelect));
            }
            get { return _selectedNode; }
        }

        private List<BrowserNodeVm> _nodes;

        public List<BrowserNodeVm> Root
        {
            get
            {
                // Built once. While Project is null, null is returned and the next read tries
                // again. Once the list exists, assigning a different Project does not rebuild it.
                if (_nodes == null && Project != null)
                    _nodes = new List<BrowserNodeVm>
                    {
                        new ProjectNodeVm(this, null, Project) {IsExpanded = true},
                    };

                return _nodes;
            }
        }

        public bool CanSelect { get { return SelectedNode != null && SelectedNode.IsSelectable; } }

        private bool? _haveSelectionHint;

        /// <summary>
        /// True when roles are required but no top-level child of the project node contains
        /// anything selectable. The result is cached on first read, so later changes to the tree or
        /// to AllowedFolderRoles are not reflected.
        /// </summary>
        public bool HaveSelectionHint
        {
            get
            {
                if (!_haveSelectionHint.HasValue)
                {
                    var project = Root.FirstOrDefault();
                    if (project == null)
                        return (bool) (_haveSelectionHint = false);

                    if (AllowedFolderRoles == null || AllowedFolderRoles.Count == 0)
                        return (bool) (_haveSelectionHint = false);

                    var folders = project.Children.OfType<BrowserNodeVm>();
                    _haveSelectionHint = folders.All(c => !c.ContainsSelectable);
                }
                return _haveSelectionHint.Value;
            }
        }

        public string HintText
        {
            get
            {
                // Lists each allowed role as text produced by the role converter, comma-separated
                // after the localized prefix; with no roles the hint is empty.
                if (AllowedFolderRoles == null || AllowedFolderRoles.Count == 0)
                    return "";

                var conv = new Converters.FolderRoleToStringConverter();
                var message = LocalizedStrings.BrowserVm_HintText_Project_should_contain_the_folder_with_role__;
                return message + String.Join(", ", AllowedFolderRoles.Select(role => conv.Convert(role, null, null, null)).ToArray());
            }
        }

        public string ToLocalButtonText
        {
            get
            {
                return SelectedItemIsDestination ? LocalizedStrings.To_Disk___ : LocalizedStrings.From_Disk___;
            }
        }
    }
}
