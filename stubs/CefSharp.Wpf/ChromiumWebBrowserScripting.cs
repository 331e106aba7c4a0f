// Stand-in for CefSharp.Wpf's ChromiumWebBrowser, added by H16 for the sign-in control (006) and the share-link
// window (011): the frame-load and page-message events and the script readiness. Without a browser engine no frame
// loads, no page posts a message and no script can run in the main frame.
namespace CefSharp.Wpf
{
    using System;

    public partial class ChromiumWebBrowser
    {
        public event EventHandler<FrameLoadEndEventArgs> FrameLoadEnd;
        public event EventHandler<JavascriptMessageReceivedEventArgs> JavascriptMessageReceived;

        public bool CanExecuteJavascriptInMainFrame => false;
    }
}
