/*
 * Registers, through ECExtension, a public navigation provider whose work
 * DirectDmsNavigationProvider performs.
 */
using Bentley.ECSystem.Extensibility;

namespace Bentley.ECOM.ProjectWiseProvider
    {
    [ECExtension]
    public class PWNavigationProviderOnDms : PWNavigationProvider
        {
        public PWNavigationProviderOnDms() : base(new DirectDmsNavigationProvider())
            { }
        }
    }
