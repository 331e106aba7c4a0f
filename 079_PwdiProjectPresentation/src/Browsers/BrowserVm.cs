using System;
using System.Collections.Generic;
using System.Linq;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation.Converters;
using PwdiProjectPresentation.NodeViewModels;

namespace PwdiProjectPresentation.Browsers
{
    public class BrowserVm : PropertyObservable
    {
        /// <summary>
        /// Gets/Sets if items should be shown in the browser as nodes
        /// </summary>
        public bool ShowProjectItems { get; set; }

        /// <summary>
        /// Gets/Sets if only mapped nodes should be selectable only
        /// </summary>
        public bool OnlyMappedAllowed { get; set; }

        /// <summary>
        /// Gets/Sets if only items should be selectable
        /// </summary>
        public bool OnlyItemsSelectable { get; set; }

        /// <summary>
        /// Gets/Sets is the item are destination
        /// </summary>
        public bool SelectedItemIsDestination { get; set; }

        /// <summary>
        /// Gets/Sets List of allowed folder roles
        /// </summary>
        public List<FolderRole> AllowedFolderRoles { get; set; }

        /// <summary>
        /// Gets/Sets if "From disk" function is allowed
        /// </summary>
        public bool CanOpenFromDisk { get; set; }

        /// <summary>
        /// Gets/Sets Project to be shown in the browser
        /// </summary>
        public Project Project { get; set; }

        /// <summary>
        /// Constructs an instance of BrowserVm
        /// </summary>
        public BrowserVm()
        {
            OnlyMappedAllowed = true;
        }

        private BrowserNodeVm _selectedNode;

        /// <summary>
        /// Gets/Sets SelectedNode
        /// </summary>
        public BrowserNodeVm SelectedNode
        {
            get { return _selectedNode; }
            set
            {
                _selectedNode = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => SelectedNode));
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => CanSelect));
            }
        }

        private List<BrowserNodeVm> _nodes;

        /// <summary>
        /// Gets ViewModel of the Project Root
        /// </summary>
        public List<BrowserNodeVm> Root
        {
            get
            {
                if (_nodes == null && Project != null)
                {
                    _nodes = new List<BrowserNodeVm>
                    {
                        new ProjectNodeVm(this, null, Project)
                        {
                            IsExpanded = true
                        }
                    };
                }
                return _nodes;
            }
        }

        /// <summary>
        /// Returns if content can be selected
        /// </summary>
        public bool CanSelect
        {
            get { return SelectedNode != null && SelectedNode.IsSelectable; }
        }


        private bool? _haveSelectionHint;

        public bool HaveSelectionHint
        {
            get
            {
                if (!_haveSelectionHint.HasValue)
                {
                    var project = Root.FirstOrDefault();
                    if (project == null)
                    {
                        _haveSelectionHint = false;
                        return false;
                    }
                    if (AllowedFolderRoles == null || AllowedFolderRoles.Count == 0)
                    {
                        _haveSelectionHint = false;
                        return false;
                    }
                    _haveSelectionHint = project.Children.OfType<BrowserNodeVm>().All(c => !c.ContainsSelectable);
                }
                return _haveSelectionHint.Value;
            }
        }



        public string HintText
        {
            get
            {
                if (AllowedFolderRoles == null || AllowedFolderRoles.Count == 0) return "";
                var conv = new FolderRoleToStringConverter();
                return LocalizedStrings.BrowserVm_HintText_Project_should_contain_the_folder_with_role__ + string.Join(
                           ", ",
                           AllowedFolderRoles.Select(role => conv.Convert(role, null, null, null)).ToArray());
            }
        }

        public string ToLocalButtonText
        {
            get
            {
                return SelectedItemIsDestination
                    ? LocalizedStrings.To_Disk___
                    : LocalizedStrings.From_Disk___;
            }
        }

        
    }
}
