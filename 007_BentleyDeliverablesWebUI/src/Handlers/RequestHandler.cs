/*
 * Decides which navigations the embedded browser may perform and attaches a resource handler to
 * every request. Schemes in the OS whitelist go to the operating system, schemes in the web
 * whitelist load normally, and everything else is cancelled. Credential, certificate and quota
 * requests are all declined through false returns.
 */
using Microsoft.Extensions.Logging;
using System;
using System.Linq;
using System.Security.Cryptography.X509Certificates;
using CefSharp;
using System.Diagnostics;

namespace Bentley.Deliverables.WebUI.Handlers
{
    public class RequestHandler : IRequestHandler
    {
        /// <summary>
        /// Also used by LifeSpanHandler, so popups and navigations follow the same external-scheme
        /// rule.
        /// </summary>
        public static readonly string[] osProtocolsWhitelist = new string[] { "mailto", "pw" };
        /// <summary>
        /// Unlike LifeSpanHandler's popup check, navigation here also allows devtools.
        /// </summary>
        public static readonly string[] webProtocolsWhitelist = new string[] { "http", "https", "devtools" };
        private readonly ILogger m_logger;

        public RequestHandler(ILogger logger)
        {
            m_logger = logger;
        }

        public IResourceRequestHandler GetResourceRequestHandler(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, bool isNavigation, bool isDownload, string requestInitiator, ref bool disableDefaultHandling)
        {
            // A new handler per request. It holds no state and only rewrites the User-Agent
            // header.
            return new ResourceRequestHandler();
        }

        public bool GetAuthCredentials(IWebBrowser chromiumWebBrowser, IBrowser browser, string originUrl, bool isProxy, string host, int port, string realm, string scheme, IAuthCallback callback)
        {
            return false;
        }

        public bool OnBeforeBrowse(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, IRequest request, bool userGesture, bool isRedirect)
        {
            if (Uri.TryCreate(request.Url, UriKind.Absolute, out Uri requestUri))
            {
                if (osProtocolsWhitelist.Where(protocol => requestUri.Scheme.Equals(protocol, StringComparison.OrdinalIgnoreCase)).Any())
                {
                    m_logger.LogInformation("Whitelisted protocol found, letting system handle request: " + request.Url);
                    Process.Start(request.Url);
                    return true;
                }
                else if (webProtocolsWhitelist.Where(protocol => requestUri.Scheme.Equals(protocol, StringComparison.OrdinalIgnoreCase)).Any())
                {
                    return false;
                }
                else
                {
                    m_logger.LogWarning("Unsupported protocol " + request.Url + " - Browse cancelled.");
                    return true; // cancel browsing
                }
            }
            else
            {
                // Relative or malformed URLs, such as a bare path, are cancelled.
                m_logger.LogWarning("Could not parse URI " + request.Url + " - Browse cancelled.");
                return true;
            }
        }

        public bool OnCertificateError(IWebBrowser chromiumWebBrowser, IBrowser browser, CefErrorCode errorCode, string requestUrl, ISslInfo sslInfo, IRequestCallback callback)
        {
            // The callback is released without being invoked, and false leaves the certificate
            // error to CEF's default rejection.
            callback.Dispose();
            return false;
        }

        public bool OnOpenUrlFromTab(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, string targetUrl, WindowOpenDisposition targetDisposition, bool userGesture)
        {
            return false;
        }

        public void OnPluginCrashed(IWebBrowser chromiumWebBrowser, IBrowser browser, string pluginPath)
        {
        }

        public bool OnQuotaRequest(IWebBrowser chromiumWebBrowser, IBrowser browser, string originUrl, long newSize, IRequestCallback callback)
        {
            // Returning false with the callback disposed means no storage quota is granted.
            callback.Dispose();
            return false;
        }

        public void OnRenderProcessTerminated(IWebBrowser chromiumWebBrowser, IBrowser browser, CefTerminationStatus status)
        {
        }

        public void OnRenderViewReady(IWebBrowser chromiumWebBrowser, IBrowser browser)
        {
        }

        /// <summary>
        /// No certificate is chosen here; false leaves selection to CEF's default behaviour.
        /// </summary>
        public bool OnSelectClientCertificate(IWebBrowser chromiumWebBrowser, IBrowser browser, bool isProxy, string host, int port, X509Certificate2Collection certificates, ISelectClientCertificateCallback callback)
        {
            callback.Dispose();
            return false;
        }
    }
}
