using System;
using System.ComponentModel;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Forms;
using CefSharp.Wpf;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Common.DependencyInjection;
using Bentley.Deliverables.Common.WindowHandling;
using Bentley.Deliverables.Login;
using Bentley.Deliverables.WebUI.Downloads;
using Bentley.Deliverables.WebUI.Downloads.FileDownload;
using Bentley.Deliverables.WebUI.Handlers;
using Bentley.Deliverables.WebUI.JSCommunicationData;
using Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal;
using Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions;
using Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package;
using Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Other;
using Bentley.Deliverables.WebUI.JSHelpers;
using CefSharp;
using Keyboard = System.Windows.Input.Keyboard;
using ModifierKeys = System.Windows.Input.ModifierKeys;
using RequestHandler = Bentley.Deliverables.WebUI.Handlers.RequestHandler;
using Key = System.Windows.Input.Key;
using KeyEventArgs = System.Windows.Input.KeyEventArgs;
using KeyEventHandler = System.Windows.Input.KeyEventHandler;

namespace Bentley.Deliverables.WebUI.Dialogs
{
    /// <summary>
    /// Interaction logic for EmbeddedBrowserWindow.xaml
    /// </summary>
    public partial class EmbeddedBrowserWindow: IDisposable
    {
        private readonly ILogger m_logger;
        private readonly IDisposable m_loggerScopeHolder;
        private readonly DocumentDownloadPathStorage m_documentDownloadPathStorage;
        private readonly CallbackToJSHandler m_callbackToJSHandler;
        private readonly CallbackFromJSHandler m_callbackFromJsHandler;
        private readonly JavascriptSafeExecutor m_jsExecutor;
        private string m_windowName;

        /// <summary>
        /// Project ID used to open this browser
        /// </summary>
        public int PWProjectId { get; }

        /// <summary>
        /// BC Key for a Project used to open this browser, needed to be able to restore browser to correct Project library
        /// </summary>
        public string ProjectBentleyConnectKeyId { get; }

        /// <summary>
        /// Last know ID (could be current)
        /// </summary>
        public Guid LastValidIdentifier
        {
            get => m_lastValidIdentifier;
            set => m_lastValidIdentifier = value;
        }

        /// <summary>
        /// Scope name to use in logging
        /// </summary>
        public string ScopeName => string.Format("{0}.{1}", m_id, m_lastValidIdentifier);

        // guids
        private Guid m_lastValidIdentifier = Guid.Empty;
        private Guid m_id = Guid.NewGuid();

        // delay package identifier update until we stop navigating through pages
        private Task m_scheduledIdentifierUpdateTask = Task.CompletedTask;
        private CancellationTokenSource m_scheduledIdentifierUpdateTaskCancellationToken = new CancellationTokenSource();

        /// <summary>
        /// Constructor showing warning message only
        /// </summary>
        /// <param name="url"></param>
        /// <param name="documentDownloadPathStorage"></param>
        public EmbeddedBrowserWindow(
            string url,
            DocumentDownloadPathStorage documentDownloadPathStorage)
        {
            m_logger = ServiceProviderInstance.Instance.GetRequiredService<ILogger<EmbeddedBrowserWindow>>();
            m_loggerScopeHolder = m_logger.BeginScope(ScopeName);
            m_documentDownloadPathStorage = documentDownloadPathStorage;

            InitializeComponents(url);

            RestoreWindowSize("EmbeddedBrowserWarning", 700, 500);

            Loaded +=
            (sender, args) =>
            {
                // workaround CefSharp issue that's preventing it from getting focus when window is first shown
                EnsureFocused();
            };
        }

        /// <summary>
        /// Initializes new instance of the EmbeddedBrowserWindow class.
        /// </summary>
        public EmbeddedBrowserWindow(
            OidcLogin oidcLogin,
            int pwProjectId,
            IActionData navigationActionData,
            ISessionManager sessionManager,
            DocumentDownloadPathStorage documentDownloadPathStorage)
        {
            m_logger = ServiceProviderInstance.Instance.GetRequiredService<ILogger<EmbeddedBrowserWindow>>();
            m_loggerScopeHolder = m_logger.BeginScope(ScopeName);

            PWProjectId = pwProjectId;

            if (navigationActionData is IPackageActionData packageActionData)
            {
                ProjectBentleyConnectKeyId = packageActionData.RepositoryId;
                // if creating a request - don't set previous transmittal ID
                m_lastValidIdentifier = packageActionData is IDraftPackageActionData draftPackageActionData &&
                                        draftPackageActionData.TemplateType != TemplateTypeDraft.None
                    ? Guid.Empty
                    : packageActionData.PackageId;
            }

            m_documentDownloadPathStorage = documentDownloadPathStorage;

            // Create browser for package view
            string url = (navigationActionData as OtherUrlActionData)?.Url ??
                         NavigationUrlGenerator.NavigationEndpointUrl.AbsoluteUri;
            InitializeComponents(url);
            var renderProcessMessageHandler = new RenderProcessMessageHandler();
            Browser.RenderProcessMessageHandler = renderProcessMessageHandler;
            // JS Executor
            m_jsExecutor = new JavascriptSafeExecutor(m_logger, Browser, renderProcessMessageHandler);
            // JS dialogs (alert, confirm, prompt) handler
            var jsDialogHandler = new BrowserDialogState();
            Browser.JsDialogHandler = new JsDialogHandler(this, m_jsExecutor, jsDialogHandler);

            var clientId = ResourceRequestHandler.pwdmUserAgent;
            var navData = new NavigationDataForPortal
            {
                ClientId = clientId,
                ActionData = navigationActionData
            };

            m_callbackToJSHandler = new CallbackToJSHandler(m_logger, Browser, oidcLogin, m_jsExecutor);
            var fileDialogHandler = new FileDialogHandler(m_logger);
            Browser.DialogHandler = fileDialogHandler;

            var fileDownloadHandler = new FileDownloadHandler(m_jsExecutor, documentDownloadPathStorage, m_logger);
            Browser.DownloadHandler = fileDownloadHandler;
            m_callbackFromJsHandler = new CallbackFromJSHandler(
                m_logger,
                oidcLogin,
                this,
                navData,
                fileDialogHandler,
                m_callbackToJSHandler,
                sessionManager,
                m_jsExecutor,
                m_documentDownloadPathStorage,
                jsDialogHandler,
                fileDownloadHandler);
            Browser.JavascriptObjectRepository.Register("pwePluginIntegrationCallbacksForJS", m_callbackFromJsHandler, true);

            // update last valid identifier after navigation completes
            Browser.LoadingStateChanged += (sender, e) =>
            {
                if (e.IsLoading)
                {
                    return;
                }

                m_logger.LogTrace("Embedded browser is loaded");
                ScheduleIdentifierUpdate();
            };

            Browser.ConsoleMessage += (sender, e) =>
            {
                m_logger.LogTrace("JS log - {Level} - {Message} - {Source}:{Line}", e.Level, e.Message, e.Source, e.Line);
            };

            RestoreWindowSize("EmbeddedBrowserWindow");
        }

        /// <summary>
        /// Restores Window size based on Windows Registry values
        /// </summary>
        /// <param name="windowName">Name of ke, will overwrite previous used name</param>
        /// <param name="defaultWidth">Width to use if not specified in registry</param>
        /// <param name="defaultHeight">Height to use if not specified in registry</param>
        internal void RestoreWindowSize(string windowName, double? defaultWidth = null, double? defaultHeight = null)
        {
            m_windowName = windowName;

            RegistryHelper.ReadWindowSize(m_windowName, this, defaultWidth, defaultHeight);
        }

        /// <summary>
        /// Creates and shows modal window.
        /// </summary>
        internal void ShowModalWindow(IntPtr hWndParent)
        {
            ShowWindow(hWndParent, null, true);
        }

        /// <summary>
        /// Creates and shows window.
        /// </summary>
        internal void ShowWindow(
            IntPtr hWndParent,
            Action<EmbeddedBrowserWindow> onClose = null,
            bool modal = false,
            bool hiddenWindow = false)
        {
            var windowInteropHelper = new System.Windows.Interop.WindowInteropHelper(this);
            windowInteropHelper.EnsureHandle();

            if (hiddenWindow)
            {
                m_logger.LogTrace("EmbeddedBrowserWindow create hidden");
                // minimize window right away
                WindowState = WindowState.Minimized;
            }

            // Determine the screen where the Window is to open.
            var screen = Screen.FromHandle(hWndParent);

            // position the window on this screen
            WindowLocationDeterminer.DetermineLocation(this, screen, modal);

            Closed += (sender, args) =>
            {
                m_logger.LogTrace($"EmbeddedBrowserWindow window '{Title}' closed");
                onClose?.Invoke(this);
            };

            if (modal)
            {
                m_logger.LogTrace("EmbeddedBrowserWindow showing modal window");
                ShowDialog();
            }
            else
            {
                m_logger.LogTrace("EmbeddedBrowserWindow created window");
                Show();

                if (hiddenWindow)
                {
                    // just hide window, it will give a (seemingly wrong) impression that app is running if not hidden
                    Hide();
                }
                else
                {
                    EnsureFocused();
                }
            }
        }

        /// <summary>
        /// Initialize browser components
        /// </summary>
        /// <param name="url">Url to load</param>
        private void InitializeComponents(string url)
        {
            var schemeHandler = new DownloadedDocumentSchemeHandlerFactory(m_documentDownloadPathStorage, m_logger);
            m_logger.LogTrace("EmbeddedBrowserWindow is initializing Cef");
            CefWebBrowserConfiguration.InitializeCef(schemeHandler);

            InitializeComponent();
            Browser.LoadHandler = new LoadHandler(ProgressImage);
            Browser.LifeSpanHandler = new LifeSpanHandler(this);
            Browser.RequestHandler = new RequestHandler(m_logger);
            Browser.MenuHandler = new ContextMenuHandler();

            // after browser is initialized - navigate to the url
            Browser.IsBrowserInitializedChanged +=
            (sender, e) =>
            {
                if (!Browser.IsBrowserInitialized)
                {
                    return;
                }

                m_logger.LogTrace($"Embedded browser is initialized, loading {url}");
                Browser.Load(url);
            };

            // update to show title changes
            Browser.TitleChanged += (sender, e) =>
            {
                Title = e.NewValue as string;
                m_logger.LogTrace($"Embedded browser title changed to {Title}");
            };

            AppDomain.CurrentDomain.DomainUnload += CloseOnDomainUnload;
        }

        /// <summary>
        /// Brings window back to front/restores window state if it was minimized.
        /// </summary>
        /// <returns>This instance</returns>
        internal EmbeddedBrowserWindow Reuse()
        {
            if (WindowState == WindowState.Minimized)
            {
                WindowState = WindowState.Normal;
            }

            return EnsureFocused();
        }

        internal EmbeddedBrowserWindow EnsureFocused()
        {
            if (WindowState == WindowState.Minimized)
            {
                WindowState = WindowState.Normal;
            }

            Activate();
            Focus();

            return this;
        }

        private async void ScheduleIdentifierUpdate()
        {
            if (!m_scheduledIdentifierUpdateTask.IsCompleted)
            {
                m_scheduledIdentifierUpdateTaskCancellationToken.Cancel();
            }

            m_scheduledIdentifierUpdateTaskCancellationToken = new CancellationTokenSource();
            m_scheduledIdentifierUpdateTask = Task.Delay(TimeSpan.FromSeconds(2),
                m_scheduledIdentifierUpdateTaskCancellationToken.Token);
            await Task.WhenAny(m_scheduledIdentifierUpdateTask).ConfigureAwait(false);

            if (m_scheduledIdentifierUpdateTask.IsCanceled ||
                m_scheduledIdentifierUpdateTask.IsFaulted)
            {
                return;
            }

            var toIdentifier = await m_callbackToJSHandler.GetCurrentPageIdentifier().ConfigureAwait(false);
            if (toIdentifier != null)
            {
                m_lastValidIdentifier = toIdentifier.Value;
            }
        }

        /// <summary>
        /// This will send message synchronously and block thread until response or timeout, must be avoided
        /// for UI thread
        /// </summary>
        /// <returns></returns>
        public Guid GetIdentifier()
        {
            var packageIdentifier = m_callbackToJSHandler.GetCurrentPageIdentifier().Result;
            if (packageIdentifier != null)
            {
                // Remember the identifier in the case of JS failure
                m_lastValidIdentifier = packageIdentifier.Value;
            }

            return packageIdentifier ?? m_lastValidIdentifier;
        }

        protected override void OnClosing(CancelEventArgs e)
        {
            m_logger.LogTrace("EmbeddedBrowserWindow.OnClose");

            // temporary cancel closing until we close the browser and won't get a BeforeClose event
            if (!BrowserClosed && Browser.GetBrowser() != null)
            {
                m_logger.LogTrace("EmbeddedBrowserWindow.OnClose is closing the browser");
                Browser.GetBrowser().CloseBrowser(false); // "silently" close the browser, won't raise OnClose here
                e.Cancel = true;
                return;
            }

            if (m_windowName != null)
            {
                RegistryHelper.SaveWindowSize(m_windowName, this);
            }

            base.OnClosing(e);
        }

        public bool IsClosed { get; private set; }

        public bool BrowserClosed { get; set; }

        protected override void OnClosed(System.EventArgs e)
        {
            base.OnClosed(e);
            IsClosed = true;

            AppDomain.CurrentDomain.DomainUnload -= CloseOnDomainUnload;
        }

        private void Browser_OnInitialized(object sender, System.EventArgs e)
        {
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposing)
            {
                return;
            }

            m_documentDownloadPathStorage?.Dispose();
            m_callbackFromJsHandler?.Dispose();
            m_jsExecutor?.Dispose();
            if (m_scheduledIdentifierUpdateTask?.IsCompleted == true) m_scheduledIdentifierUpdateTask.Dispose();
            m_scheduledIdentifierUpdateTaskCancellationToken?.Dispose();
            Browser?.Dispose();
            m_loggerScopeHolder?.Dispose();
        }

        private void CloseOnDomainUnload(object o, EventArgs e)
        {
            // when this window belongs to the app domain - closing the window will close the app
            m_logger.LogTrace($"EmbeddedBrowserWindow.CloseOnDomainUnload");
            Close();
        }

        private void Window_KeyDown(object sender, KeyEventArgs e)
        {
            switch (e.Key)
            {
                case Key.F5:
                    var ignoreCache = Keyboard.Modifiers.HasFlag(ModifierKeys.Control);
                    m_logger.LogInformation($"F5 pressed, Reloading page. IgnoreCache={ignoreCache}");
                    Browser.Reload(ignoreCache);
                    break;
                case Key.F12:
                    if (RegistryHelper.IsDeveloperToolsAvailable())
                    {
                        m_logger.LogInformation("F12 pressed, Showing developer tools");
                        Browser.ShowDevTools();
                    }
                    break;
            }
        }
    }
}
