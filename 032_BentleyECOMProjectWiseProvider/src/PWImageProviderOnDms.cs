/*
 * Registers, through ECExtension, a public image provider whose work DirectDmsImageProvider
 * performs.
 */
using Bentley.ECSystem.Extensibility;

namespace Bentley.ECOM.ProjectWiseProvider
    {
    [ECExtension]
    public class PWImageProviderOnDms : PWImageProvider
        {
        public PWImageProviderOnDms() : base(new DirectDmsImageProvider())
            { }
        }
    }
