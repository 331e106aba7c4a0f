using System.Collections.Generic;
using PwdiProjectPresentation.NodeViewModels;
using System.Windows;

namespace PwdiProjectPresentation.Parameters
{
    using System.Collections.Generic;

    /// <summary>
    /// The parameters registry.
    /// </summary>
    public class ParametersRegistry
    {
        /// <summary>
        /// The _providers.
        /// </summary>
        private readonly List<IParameterProvider> _providers = new List<IParameterProvider>();

        /// <summary>
        /// Gets the providers.
        /// </summary>
        public IEnumerable<IParameterProvider> Providers => this._providers;

        /// <summary>
        /// The add provider.
        /// </summary>
        /// <param name="p">
        /// The p.
        /// </param>
        public void AddProvider(IParameterProvider p)
        {
            this._providers.Add(p);
        }
    }
}
