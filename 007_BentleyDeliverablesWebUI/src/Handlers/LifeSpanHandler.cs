/*
 * Controls closing and popups of the embedded browser. Closing the main browser also closes the
 * hosting WPF window. Popup requests never open a new browser window; links with an allowed scheme
 * are handed to the operating system instead.
 */
using Bentley.Deliverables.WebUI.Dialogs;
using CefSharp;
using System;
using System.Diagnostics;
using System.Linq;

namespace Bentley.Deliverables.WebUI.Handlers
{
    internal class LifeSpanHandler : ILifeSpanHandler
    {
        private readonly EmbeddedBrowserWindow m_parentWindow;

        public LifeSpanHandler(EmbeddedBrowserWindow parentWindow)
        {
            m_parentWindow = parentWindow;
        }

        /// <summary>
        /// Popups return false so CEF closes them itself. For the main browser, BrowserClosed is
        /// set before the window is closed. The window's own closing logic can then see that the
        /// browser has already gone.
        /// </summary>
        public bool DoClose(IWebBrowser chromiumWebBrowser, IBrowser browser)
        {
            if (browser.IsPopup)
            {
                return false;
            }

            m_parentWindow.BrowserClosed = true;
            if (!m_parentWindow.IsClosed)
            {
                // The call is synchronous, so the window has finished closing before true is
                // returned to CEF.
                m_parentWindow.Dispatcher.Invoke(() =>
                {
                    m_parentWindow.Close();
                });
            }

            return true;
        }

        public void OnAfterCreated(IWebBrowser chromiumWebBrowser, IBrowser browser)
        {
        }

        public void OnBeforeClose(IWebBrowser chromiumWebBrowser, IBrowser browser) { }

        public bool OnBeforePopup(IWebBrowser chromiumWebBrowser, IBrowser browser, IFrame frame, string targetUrl, string targetFrameName,
            WindowOpenDisposition targetDisposition, bool userGesture, IPopupFeatures popupFeatures, IWindowInfo windowInfo,
            IBrowserSettings browserSettings, ref bool noJavascriptAccess, out IWebBrowser newBrowser)
        {
            // Stays null because no popup browser is ever created here.
            newBrowser = null;
            // Allows http, https and the OS protocol whitelist shared with RequestHandler. For
            // example "mailto:a@b" parses with scheme mailto and goes to the system handler. A
            // relative or unknown-scheme target is silently dropped.
            if (Uri.TryCreate(targetUrl, UriKind.Absolute, out Uri targetUri)
                && (targetUri.Scheme.Equals(Uri.UriSchemeHttp, StringComparison.OrdinalIgnoreCase)
                    || targetUri.Scheme.Equals(Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase)
                    || RequestHandler.osProtocolsWhitelist.Any(protocol => targetUri.Scheme.Equals(protocol, StringComparison.OrdinalIgnoreCase))))
            {
                Process.Start(targetUrl);
            }
            // True cancels the popup in every case, including the ones handed to the system.
            return true;
        }
    }
}
