using System.Collections.ObjectModel;
using ProjectWise.Integrations.Common.Utils;
using PwdiProjectPresentation.NodeViewModels;

namespace ProjectPlugin.RevitServer
{
    /// <summary>
    /// Model of the Revit Server browser: the active server's folder tree (folders and models read through the
    /// provider as they are expanded) and the node the user selected.
    /// </summary>
    public class BrowserVm : PropertyObservable
    {
        private RevitServerProvider _provider;
        private BrowserNodeVm _selectedNode;
        private ObservableCollection<BaseTreeNodeVm> _nodes;

        /// <summary>Only models (not folders) can be chosen.</summary>
        public bool OnlyItemsSelectable { get; set; }

        /// <summary>Models are listed beside the folders.</summary>
        public bool ShowProjectItems { get; set; }

        public RevitServerProvider Provider
        {
            get { return _provider; }
            set
            {
                _provider = value;
                _nodes = null;
                OnPropertyChanged(nameof(Nodes));
            }
        }

        /// <summary>The root of the active server.</summary>
        public ObservableCollection<BaseTreeNodeVm> Nodes
        {
            get
            {
                if (_nodes == null)
                {
                    _nodes = new ObservableCollection<BaseTreeNodeVm>();
                    if (_provider != null && _provider.ActiveServer != null)
                        _nodes.Add(new FolderNodeVm(this, null, new RFolder { Name = _provider.ActiveServer, Path = "/" }, _provider));
                }
                return _nodes;
            }
        }

        public BrowserNodeVm SelectedNode
        {
            get { return _selectedNode; }
            set
            {
                _selectedNode = value;
                OnPropertyChanged(nameof(SelectedNode));
                OnPropertyChanged(nameof(CanSelect));
            }
        }

        /// <summary>The selected node can be chosen.</summary>
        public bool CanSelect => _selectedNode != null && _selectedNode.IsSelectable;
    }
}
