// Plain stand-ins for the plug-in's sign-in windows (a browser on SharePoint's and Yammer's sign-in pages, through
// WebView2): sign-in services can't be had here. No window opens and nobody signs in: no cookies, no token.
namespace SharePointPlugin
{
    using System.Net;

    internal static class WebView2Helper
    {
        /// <summary>The sign-in cookies of the site, from the browser: none here.</summary>
        public static CookieCollection ExtractAuthCookiesFromUrl(string url, object ownerWindow)
        {
            return null;
        }
    }

    internal static class ClaimClientContext
    {
        /// <summary>Shows the sign-in page of the site and gives its cookies once signed in: none here.</summary>
        public static CookieCollection GetAuthenticatedContext(string targetSiteUrl)
        {
            return null;
        }
    }

    internal static class DisplayLoginForm
    {
        public static bool IsLoginWindowOpen()
        {
            return false;
        }
    }

    internal class YammerAuthentication
    {
        public string accessToken;

        /// <summary>Shows Yammer's OAuth page and keeps the token of its redirect: no page here.</summary>
        public void Show(string url)
        {
        }
    }
}
