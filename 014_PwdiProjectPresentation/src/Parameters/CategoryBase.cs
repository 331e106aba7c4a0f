using System.Collections.Generic;
using PwdiProjectPresentation.NodeViewModels;
using System.Windows;

namespace PwdiProjectPresentation.Parameters
{
    using PwdiProject;

    /// <summary>
    /// The category base.
    /// </summary>
    public class CategoryBase : NamedObject
    {
        /// <summary>
        /// The _categories.
        /// </summary>
        protected List<CategoryBase> _categories = new List<CategoryBase>();

        /// <summary>
        /// The _parameters.
        /// </summary>
        protected List<ParameterBase> _parameters = new List<ParameterBase>();

        /// <summary>
        /// Gets the categories.
        /// </summary>
        public List<CategoryBase> Categories => this._categories;

        /// <summary>
        /// Gets the parameters.
        /// </summary>
        public List<ParameterBase> Parameters => this._parameters;
    }
}
