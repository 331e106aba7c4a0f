using System.Collections.ObjectModel;
using System.Linq;
using ProjectWise.Integrations.Common.Utils;
using PwdiProject;
using PwdiProjectPresentation.Converters;
using PwdiProjectPresentation.NodeViewModels;

namespace PwdiProjectPresentation.Browsers
{
    /// <summary>
    /// Base class for the project share browser node view models
    /// </summary>
    public class ProjectShareNodeVM : BaseTreeNodeVm
    {
        protected ProjectShareVM _model;

        public ProjectShareNodeVM(ProjectShareVM model, BaseTreeNodeVm parent, NamedObject pi)
            : base(parent, pi)
        {
            _model = model;
            IsSelectable = false;
        }

        private bool _isSelectable;
        /// <summary>
        /// Gets or sets if item is selectable
        /// </summary>
        public bool IsSelectable
        {
            get => _isSelectable;
            set
            {
                if (_isSelectable == value) return;
                _isSelectable = value;
                OnPropertyChanged(PropertySupport.ExtractPropertyName(() => IsSelectable));
            }
        }

        private bool? _containsSelectable;
        /// <summary>
        /// Property to show if the node or any of its children should be selectable
        /// </summary>
        public bool ContainsSelectable
        {
            get
            {
                if (IsSelectable) return true;
                if (!_containsSelectable.HasValue && Children != null)
                {
                    _containsSelectable = Children.Any(c => (c as ProjectShareNodeVM).ContainsSelectable);
                }
                if (!_containsSelectable.HasValue) return true;
                return _containsSelectable.Value;
            }
        }
        
        /// <summary>
        /// The base node has no child items
        /// </summary>
        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                return null;
            }
        }
    }
}
