/*
 * Describes the data behind the parameter tree. A category holds nested categories and parameters,
 * and each parameter renders as its name between dollar signs. A registry keeps IParameterProvider
 * instances in the order they were added, with no duplicate check.
 */
using PwdiProject;
using System.Collections.Generic;

namespace PwdiProjectPresentation.Parameters
{
    public class CategoryBase : NamedObject
    {
        protected List<CategoryBase> _categories = new List<CategoryBase>();
        public List<CategoryBase> Categories => _categories;
        protected List<ParameterBase> _parameters = new List<ParameterBase>();
        public List<ParameterBase> Parameters => _parameters;
    }

    public class ParameterBase : NamedObject
    {
        public const char EncloseSymbol = '$';
        /// <summary>
        /// For a parameter named Width this gives $Width$; subclasses may override it.
        /// </summary>
        public virtual string Expression => $"{EncloseSymbol}{Name}{EncloseSymbol}";
    }

    public class ParametersRegistry
    {
        private readonly List<IParameterProvider> _providers = new List<IParameterProvider>();

        public void AddProvider(IParameterProvider p)
        {
            _providers.Add(p);
        }

        public IEnumerable<IParameterProvider> Providers => _providers;
    }
}
