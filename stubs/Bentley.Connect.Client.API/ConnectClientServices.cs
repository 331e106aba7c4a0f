// Stand-in for the sign-in client's API (Bentley.Connect.Client.API), added by H16 for the CONNECT integration
// parts: the client runs while the stand-in is loaded; its service discovery hands on to the discovery client's
// stand-in (BUDDIClient: the local table that BUDDI_URL_TABLE names) for the region set in BuddiRegion; a known
// project's portal page lies under the discovered "ConnectPortalUrl".
using System;
using Bentley.Discovery.Buddi.Client;

namespace Bentley.Connect.Client.API.V1
{
    public partial class ConnectClientAPI : IDisposable
    {
        /// <summary>
        /// Region code of the services the client discovers (set by the caller that drives the stand-in)
        /// </summary>
        public static int BuddiRegion { get; set; }

        public bool IsRunning() { return true; }

        public bool IsUserSessionActive() { return IsLoggedIn(); }

        /// <summary>
        /// URL of the named service; null where discovery knows none
        /// </summary>
        public string GetBuddiUrl(string name)
        {
            return new BUDDIClient().GetUrl(name, BuddiRegion);
        }

        /// <summary>
        /// The portal page of a project the signed-in user knows; null otherwise or where discovery knows no portal
        /// </summary>
        public string GetProjectHomepage(string projectId)
        {
            string portal = GetBuddiUrl("ConnectPortalUrl");
            if (string.IsNullOrEmpty(portal) || GetProject(projectId) == null) return null;
            return portal.TrimEnd('/') + "/project/index?projectId=" + Uri.EscapeDataString(projectId);
        }

        /// <summary>
        /// The address that opens a portal page signed in (A2P); the stand-in's browser needs no sign-in step, so it
        /// is the page itself for the signed-in user
        /// </summary>
        public string GetA2PUrl(string url)
        {
            if (!IsLoggedIn()) throw new ConnectClientAPIException("No user is signed in");
            return url;
        }

        public void Dispose()
        {
        }
    }
}
