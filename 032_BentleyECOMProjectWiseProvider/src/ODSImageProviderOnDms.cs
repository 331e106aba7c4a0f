/*
 * Registers, through ECExtension, an ODS image provider backed by a DirectOdsImageProvider.
 */
using Bentley.ECSystem.Extensibility;

namespace Bentley.ECOM.ProjectWiseProvider
    {
    [ECExtension]
    class ODSImageProviderOnDms : ODSImageProvider
        {
        public ODSImageProviderOnDms() : base(new DirectOdsImageProvider())
            { }
        }
    }
