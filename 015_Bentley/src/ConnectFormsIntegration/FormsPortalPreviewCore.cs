/*
 * Provides an internal IPortalPreviewCore implementation whose only member is an empty
 * parameterless constructor, so it holds no state.
 */
using Bentley.ProjectWise.ConnectIntegration.PortalPreview.API;
using Bentley.ProjectWise.ConnectIntegration.PortalPreview;

namespace ConnectFormsIntegration
{
    internal class FormsPortalPreviewCore : IPortalPreviewCore
    {
        public FormsPortalPreviewCore()
        {

        }
    }
}
