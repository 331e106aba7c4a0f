/*
 * Per-request hook that appends CefSharp/CEF and connector version tokens to every outgoing
 * User-Agent header. It installs no custom handlers, filters or cookie rules.
 */
using CefSharp;
using System.Reflection;

namespace Bentley.Deliverables.WebUI.Handlers
{
    internal class ResourceRequestHandler : IResourceRequestHandler
    {
        public static readonly string pwdmUserAgent = $"{PwdmUserAgentName}/{Assembly.GetExecutingAssembly().GetName().Version}";
        public const string PwdmUserAgentName = "PWDMConnector";
        /// <summary>
        /// Formed as "CefSharp/&lt;CefSharp version&gt;(Cef &lt;CEF version&gt;)", with the version
        /// values read from the running Cef.
        /// </summary>
        public static readonly string cefSharpAgent = $"{nameof(CefSharp)}/{Cef.CefSharpVersion}({nameof(Cef)} {Cef.CefVersion})";

        public ICookieAccessFilter GetCookieAccessFilter(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request)
        {
            return null;
        }

        public IResourceHandler GetResourceHandler(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request)
        {
            return null;
        }

        public IResponseFilter GetResourceResponseFilter(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response)
        {
            return null;
        }

        /// <summary>
        /// The original agent is kept and the two tokens are appended after it. If the header is
        /// absent, the null value joins as empty, so the result starts with a space. The true
        /// argument overwrites the existing header instead of adding a second one.
        /// </summary>
        public CefReturnValue OnBeforeResourceLoad(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IRequestCallback callback)
        {
            string origAgent = request.Headers["User-Agent"];
            request.SetHeaderByName("User-Agent", string.Join(" ", origAgent, cefSharpAgent, pwdmUserAgent), true);
            // The decision is synchronous through the returned Continue, so the callback is not
            // needed and is released.
            callback.Dispose();
            return CefReturnValue.Continue;
        }

        public bool OnProtocolExecution(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request)
        {
            return false;
        }

        public void OnResourceLoadComplete(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response, UrlRequestStatus status, long receivedContentLength)
        {
        }

        public void OnResourceRedirect(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response, ref string newUrl)
        {
        }

        public bool OnResourceResponse(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, IResponse response)
        {
            return false;
        }
    }
}
