using System;
using Bentley.Connect.Client.API.V1;
using Bentley.ProjectWise.ConnectIntegration.PortalPreview.API;
using CppCliRuntime;

namespace Bentley.ProjectWise.ConnectIntegration.FormsIntegration
{
    internal partial class FormsPortalPreviewCore
    {
        /// <summary>
        /// The name under which the CONNECTION client's service discovery knows the forms portal.
        /// </summary>
        private const string FormsPortalUrlName = "ConnectFormsPortalUrl";

        public string GetTabTitle(ISelectedItem selectedItem)
        {
            return "CONNECT Forms";
        }

        /// <summary>
        /// The tab shows the forms of the CONNECT project that the selected item is in.
        /// </summary>
        public bool CanDisplay(ISelectedItem selectedItem)
        {
            return null != selectedItem && selectedItem.IsInConnectedProject();
        }

        /// <summary>
        /// The forms portal page of the selected item's CONNECT project; null where the client knows no forms portal.
        /// </summary>
        public Uri GetPortalUrl(ISelectedItem selectedItem)
        {
            using (var api = new ClientApiHandle(new ConnectClientAPI()))
            {
                if (!api.op_MemberSelection().IsRunning() || !api.op_MemberSelection().IsLoggedIn())
                    return null;
                string portal = api.op_MemberSelection().GetBuddiUrl(FormsPortalUrlName);
                if (string.IsNullOrEmpty(portal))
                    return null;
                return new Uri(portal.TrimEnd('/') + "/project/" + selectedItem.GetConnectedProjectId());
            }
        }
    }
}
