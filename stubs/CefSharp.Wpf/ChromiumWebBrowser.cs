// Stand-in for CefSharp.Wpf's ChromiumWebBrowser (the embedded Chromium browser's WPF control; a renderer is not
// rebuilt): a plain control that keeps its handlers and address. Without a browser engine it never initializes,
// so GetBrowser() stays null and no page loads.
namespace CefSharp.Wpf
{
    using System;
    using System.Windows;
    using System.Windows.Controls;

    public partial class ChromiumWebBrowser : Control, IWebBrowser
    {
        private readonly ObjectRepository m_repository = new ObjectRepository();

        public event EventHandler<ConsoleMessageEventArgs> ConsoleMessage;
        public event EventHandler<LoadingStateChangedEventArgs> LoadingStateChanged;
        public event DependencyPropertyChangedEventHandler IsBrowserInitializedChanged;
        public event DependencyPropertyChangedEventHandler TitleChanged;

        public string Address { get; private set; }
        public bool IsBrowserInitialized => false;
        public IJavascriptObjectRepository JavascriptObjectRepository => m_repository;
        public IDialogHandler DialogHandler { get; set; }
        public IDownloadHandler DownloadHandler { get; set; }
        public IJsDialogHandler JsDialogHandler { get; set; }
        public ILifeSpanHandler LifeSpanHandler { get; set; }
        public ILoadHandler LoadHandler { get; set; }
        public IContextMenuHandler MenuHandler { get; set; }
        public IRenderProcessMessageHandler RenderProcessMessageHandler { get; set; }
        public IRequestHandler RequestHandler { get; set; }

        /// <summary>
        /// Always null here. CefSharp returns the underlying browser once it has been created.
        /// </summary>
        public IBrowser GetBrowser() => null;

        public ICookieManager GetCookieManager() => null;

        /// <summary>
        /// Only records the address, whereas CefSharp's control also navigates to it.
        /// </summary>
        public void Load(string url)
        {
            Address = url;
        }

        public void Reload()
        {
        }

        public void ShowDevTools()
        {
        }

        public void Dispose()
        {
            IsDisposed = true;
        }

        private class ObjectRepository : IJavascriptObjectRepository
        {
            public void Register(string name, object objectToBind, bool isAsync, BindingOptions options = null)
            {
            }
        }
    }
}
