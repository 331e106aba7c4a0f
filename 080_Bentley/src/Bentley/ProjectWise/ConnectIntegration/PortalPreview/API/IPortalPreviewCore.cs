using System;

namespace Bentley.ProjectWise.ConnectIntegration.PortalPreview.API
{
    /// <summary>
    /// Provides the content of a portal preview tab.
    /// </summary>
    public interface IPortalPreviewCore
    {
        string GetTypeName();

        string GetTabTitle(ISelectedItem selectedItem);

        bool CanDisplay(ISelectedItem selectedItem);

        Uri GetPortalUrl(ISelectedItem selectedItem);
    }
}
