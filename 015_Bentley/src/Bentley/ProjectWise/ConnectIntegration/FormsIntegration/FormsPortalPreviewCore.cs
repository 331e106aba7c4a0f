/*
 * Gives this portal preview core the fixed type name that identifies it through
 * IPortalPreviewCore.
 */
using Bentley.Connect.Client.API.V1;
using Bentley.ProjectWise.ConnectIntegration.PortalPreview.API;

namespace Bentley.ProjectWise.ConnectIntegration.FormsIntegration
{
    internal partial class FormsPortalPreviewCore : IPortalPreviewCore
    {
        public string GetTypeName()
        {
            return "ConnectFormsPortalPreview";
        }
    }
}
