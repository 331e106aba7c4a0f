/*
 * Presents a category as a tree node whose children, nodes for its subcategories and parameters,
 * are built on first access.
 */
using System.Collections.ObjectModel;
using System.Windows;

using PwdiProject;
using PwdiProject.ProjObjects;

using PwdiProjectPresentation.NodeViewModels;
using SharedClasses;
using PwdiProjectPresentation.CrossView;

namespace PwdiProjectPresentation.Parameters
{
    public class CategoryNodeVm : BaseTreeNodeVm
    {
        /// <summary>
        /// Kept as CategoryBase so Children can walk its Categories and Parameters.
        /// </summary>
        protected CategoryBase _cat;

        public CategoryNodeVm(BaseTreeNodeVm parent, CategoryBase c) : base(parent, c)
        {
            _cat = c;
            ToolTip = c.Name;
        }

        public override ObservableCollection<BaseTreeNodeVm> Children
        {
            get
            {
                // Builds the list only while it is null; later reads return the same cached
                // collection.
                if (_children == null)
                {
                    _children = new ObservableCollection<BaseTreeNodeVm>();
                    // Subcategories are added before parameters, so they list first; each child
                    // gets this node as parent.
                    foreach (var cat in _cat.Categories)
                    {
                        _children.Add(new CategoryNodeVm(this, cat));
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
