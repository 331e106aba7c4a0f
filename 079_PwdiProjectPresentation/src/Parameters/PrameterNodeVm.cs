/*
 * Wraps parameter categories and parameters as tree nodes. A category node builds child nodes for
 * its subcategories first and then for its parameters. A parameter node is a leaf that shows its
 * expression as a tooltip, in semibold text.
 */
using System.Collections.ObjectModel;
using System.Windows;
using PwdiProject;
using PwdiProjectPresentation.NodeViewModels;

namespace PwdiProjectPresentation.Parameters
{
    public class ParameterNodeVm : BaseTreeNodeVm
    {
        protected ParameterBase _param;

        internal ParameterNodeVm(BaseTreeNodeVm parent, ParameterBase p)
            : base(parent, p)
        {
            _param = p;
            this.ToolTip = p.Expression;
            FontWeight = FontWeights.SemiBold;
        }

        /// <summary>
        /// Returns null, so a parameter node has no children collection at all.
        /// </summary>
        public override ObservableCollection<BaseTreeNodeVm> Children => null;
        public string Expression => _param.Expression;
    }

    public class CategoryNodeVm : BaseTreeNodeVm
    {
        protected CategoryBase _cat;

        public CategoryNodeVm(BaseTreeNodeVm parent, CategoryBase c)
            : base(parent, c)
        {
            _cat = c;
            this.ToolTip = c.Name;
        }

        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                // Children are built on first read and reused while _children stays set.
                if (null == _children)
                {
                    _children = new ObservableCollection<BaseTreeNodeVm>();
                    foreach (CategoryBase cb in _cat.Categories)
                    {
                        _children.Add(new CategoryNodeVm(this, cb));
                    }
                    foreach (var par in _cat.Parameters)
                    {
                        _children.Add(new ParameterNodeVm(this, par));
                    }
                }
                return _children;
            }
        }
    }
}
