/*
 * Partial IPortalPreviewCore implementation whose GetTypeName returns a fixed name, with a static
 * title resource id starting at zero.
 */
using Bentley.ProjectWise.ConnectIntegration.PortalPreview;
using Bentley.ProjectWise.ConnectIntegration.PortalPreview.API;

namespace Bentley.ProjectWise.ConnectIntegration.PortalPreview
{
    partial class ProjectPortalPreviewCore : IPortalPreviewCore
    {
        private static uint s_titleResourceId = 0;

        public virtual string GetTypeName()
        {
            return "ConnectProjectPortalPreview";
        }
    }
}
