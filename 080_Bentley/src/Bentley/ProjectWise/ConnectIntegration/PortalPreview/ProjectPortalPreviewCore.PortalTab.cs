using System;
using Bentley.Connect.Client.API.V1;
using Bentley.ProjectWise.ConnectIntegration.PortalPreview.API;

namespace Bentley.ProjectWise.ConnectIntegration.PortalPreview
{
    partial class ProjectPortalPreviewCore
    {
        public virtual string GetTabTitle(ISelectedItem selectedItem)
        {
            return "CONNECT Project";
        }

        /// <summary>
        /// The tab shows the portal of the CONNECT project that the selected item is in.
        /// </summary>
        public virtual bool CanDisplay(ISelectedItem selectedItem)
        {
            return null != selectedItem && selectedItem.IsInConnectedProject();
        }

        /// <summary>
        /// The portal page of the selected item's CONNECT project; null where the client knows none.
        /// </summary>
        public virtual Uri GetPortalUrl(ISelectedItem selectedItem)
        {
            using (var api = new ConnectClientAPI())
            {
                if (!api.IsRunning() || !api.IsLoggedIn())
                    return null;
                string url = api.GetProjectHomepage(selectedItem.GetConnectedProjectId().ToString());
                return string.IsNullOrEmpty(url) ? null : new Uri(url);
            }
        }
    }
}
