/*
 * Registers, through ECExtension, the content provider unchanged, built with its base
 * parameterless constructor.
 */
using Bentley.ECSystem.Extensibility;

namespace Bentley.ECOM.ProjectWiseProvider
    {
    [ECExtension]
    class ProjectWiseContentProviderInproc : ProjectWiseContentProvider
        {
        public ProjectWiseContentProviderInproc() : base()
            { }
        }
    }
