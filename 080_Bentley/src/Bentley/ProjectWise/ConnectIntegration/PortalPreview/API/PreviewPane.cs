using msclr;

namespace Bentley.ProjectWise.ConnectIntegration.PortalPreview.API
{
    /// <summary>
    /// Contains PW-specific methods to implement Connect Project Portal preview tab on PW explorer.
    /// </summary>
    public static class PreviewPane
    {
        /// <summary>
        /// Loads the Connect Project Portal preview tab.
        /// </summary>
        /// <param name="portalPreviewCore">A IPortalPreviewCore object of ref.</param>
        /// <returns>Returns true if the tab is loaded, else false.</returns>
        public static bool AddNewTab(IPortalPreviewCore portalPreviewCore)
        {
            return (Module1.AddPreviewPaneTab(portalPreviewCore));
        }
    }
}
