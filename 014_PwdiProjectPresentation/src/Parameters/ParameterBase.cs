using PwdiProjectPresentation.NodeViewModels;
using System.Windows;

namespace PwdiProjectPresentation.Parameters
{
    using PwdiProject;

    /// <summary>
    /// The parameter base.
    /// </summary>
    public class ParameterBase : NamedObject
    {
        /// <summary>
        /// The enclose symbol.
        /// </summary>
        public const char EncloseSymbol = '$';

        /// <summary>
        /// Gets the expression.
        /// </summary>
        public virtual string Expression => $"{EncloseSymbol}{base.Name}{EncloseSymbol}";
    }
}
