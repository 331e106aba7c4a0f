/*
 * Hosts an embedded Chromium browser in a WPF window that shows a share-link page built from the
 * caller's object details. The constructor sets up CEF, builds the page URL from a base URL, and
 * loads it once the browser control reports it is initialized. After each main-frame load, a
 * script is injected that posts a message when the element with id close-button is clicked, and
 * the message handler closes the window. A background task polls the page's modal height every 50
 * ms and resizes the window to match. The Closing handler stops that task and waits for it before
 * disposing its token source.
 */
using System;
using System.Net;
using System.Windows;
using System.Windows.Input;
using System.Configuration;
using System.Reflection;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using Bentley.Connect.Client.API.V1;
using Bentley.Discovery.Buddi.Client;
using CefSharp;
using CefSharp.Wpf;

namespace ChromiumWrapper
    {
    /// <summary>
    /// Interaction logic for MainWindow.xaml
    /// </summary>
    public partial class MainWindow : Window
        {
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="datasourceName">Projectwise datasource name</param>
        /// <param name="objectId">Folder/Document ID</param>
        /// <param name="isDocument">Whether its a Folder or Document</param>
        /// <param name="objectName">Folder/Document Name</param>
        /// <param name="projectId">Project ID</param>
        /// <param name="workAreaId">Workarea ID</param>
        public MainWindow ( string datasourceName, Guid objectId, bool isDocument, string objectName, Guid? projectId, Guid? workAreaId )
            {
            // Runs before InitializeComponent so CEF is set up with the wrapper's cache and
            // rendering settings before the XAML creates the browser control. It does nothing if
            // CEF is already initialized.
            CefWebBrowserConfiguration.InitializeCef();
            InitializeComponent();
            var baseUrl = GetURL();
            // Colons in the datasource name become "~3A" before URL encoding, and objectType is
            // "doc" for a document or "folder" otherwise.
            m_url = String.Format ( "{0}/share-link?datasource=Bentley.PW--{1}&objectId={2}&objectType={3}&objectName={4}",
                         baseUrl, WebUtility.UrlEncode (datasourceName.Replace (":", "~3A")), objectId, isDocument ? "doc" : "folder", WebUtility.UrlEncode (objectName));

            // Both IDs must be present. If either is null, neither is appended.
            if ( projectId.HasValue && workAreaId.HasValue )
                m_url += String.Format ( "&workAreaId={0}&projectId={1}", workAreaId.Value, projectId.Value );
     
            Loaded += (sender, args) =>
                {
                // The delta is the window's height outside the browser grid. For example, a 600 px
                // window with a 520 px grid gives 80, so a 400 px modal later sizes the window to
                // 480.
                m_gridDelta = this.ActualHeight - this.BrowserGrid.ActualHeight;
                };
            Closing += ( sender, args ) =>
                {
                // Cancel first so the polling loop exits. Wait so no script call or resize is
                // queued afterwards. Dispose only after the wait, because the loop reads the token
                // source until it stops.
                m_cancelationTokenSource.Cancel();
                m_resizeTask.Wait();
                m_cancelationTokenSource.Dispose();
                };

            this.Browser.MenuHandler = new CustomContextHandler();

            this.Browser.IsBrowserInitializedChanged += ( object sender, DependencyPropertyChangedEventArgs args ) =>
                {
                // The event fires on every change of the property, so the page is loaded only when
                // it becomes true.
                if ( !this.Browser.IsBrowserInitialized )
                    return;
                this.Browser.Load ( m_url );
                };

            this.Browser.JavascriptMessageReceived += ( object sender, JavascriptMessageReceivedEventArgs args ) =>
                {
                var message = (string) args.Message;
                if ( String.IsNullOrEmpty ( message ) )
                    return;
                int result = -1;
                // Messages that are not a non-negative integer are ignored.
                if ( !Int32.TryParse ( message, out result ) ||  result < 0 )
                    return;

                switch ( result )
                    {
                    case s_closeButtonClickEvent:
                        {
                        Action action = () =>
                            {
                            this.Close ();
                            };
                        // Close is queued on the window's dispatcher rather than called from the
                        // browser's event thread.
                        Dispatcher.BeginInvoke ( action );
                        }
                        break;
                    }
                };
            this.Browser.FrameLoadEnd += ( sender, args ) =>
                {
                // Sub-frame loads are skipped, so the listener is added only to the main page,
                // once per main-frame load.
                if ( !args.Frame.IsMain )
                    return;
                // Braces are doubled for String.Format. A click on close-button posts "0", which
                // the message handler above turns into a close.
                this.Browser.ExecuteScriptAsync ( String.Format ( @"
                            window.addEventListener ('click',
                                (e) =>
                                    {{
                                    if (e.target.id == ""close-button"")
                                        {{
                                        CefSharp.PostMessage (""{0}"");
                                        }}
                                    }})", s_closeButtonClickEvent ) );
                };

            Action checkDocumentHeight = () =>
                {
                while ( !m_cancelationTokenSource.IsCancellationRequested )
                    {
                    // Until the main frame can run JavaScript, the loop only sleeps and retries.
                    if ( !this.Browser.CanExecuteJavascriptInMainFrame )
                        {
                        Thread.Sleep ( 50 );
                        continue;
                        }

                    // The script returns -1 when the modal element is absent. Otherwise it returns
                    // the larger of its scroll height and offset height.
                    const string scriptToGetDocumentHeight =
                        "(function(){" +
                        "var element = document.getElementById(\"share-link-modal\");" +
                        "if (element == null)" +
                        "    return -1;" +
                        "return Math.max (" +
                        "element.scrollHeight, " +
                        "element.offsetHeight);" +
                        "})();";

                    var task = this.Browser.EvaluateScriptAsync ( scriptToGetDocumentHeight );
                    // Blocking here holds up only this background task, not the UI thread.
                    task.Wait ( );

                    if ( task.Result.Success && null != task.Result.Result )
                        {
                        var result = (int) task.Result.Result;
                        // A result of -1 leaves the window height unchanged.
                        if ( -1 != result )
                            {
                            Action resizeWindow = () =>
                                {
                                // The window height is the modal's height plus the delta captured
                                // in Loaded.
                                this.Height = m_gridDelta + result;
                                };
                            Dispatcher.BeginInvoke ( resizeWindow );
                            }
                        }

                    Thread.Sleep ( 50 );
                    }
                };

            // The token only stops the task from starting if it was already cancelled. The loop
            // checks cancellation itself.
            m_resizeTask = Task.Run ( checkDocumentHeight, m_cancelationTokenSource.Token );
            }

        /// <summary>
        /// Gets the BUDDI region ID from the executable
        /// </summary>
        /// <returns>BUDDI region id</returns>

        private static int GetBuddiRegion ( )
            {
            int buddiRegionCode;
            try
                {
                var thisDllLocation = System.Reflection.Assembly.GetExecutingAssembly ().Location;
                // The first Parent is the folder holding this assembly, and the second is the
                // folder above it.
                var programDirectory = new DirectoryInfo ( thisDllLocation ).Parent.Parent;
                // OpenExeConfiguration reads the ".config" file that sits beside the given path.
                Configuration config = ConfigurationManager.OpenExeConfiguration ( programDirectory.FullName + @"\Bentley.ProjectWise.IdentityProviderRP.Core.dll" );
                buddiRegionCode = Convert.ToInt32 ( config.AppSettings.Settings [ "BuddiRegionCode" ].Value );
                }
            catch ( System.Exception )
                {
                // Any failure falls back to region 1, including a missing file, a missing key or a
                // non-numeric value.
                buddiRegionCode = 1;
                }
            return buddiRegionCode;
            }

        /// <summary>
        /// Resolves the Share-Link URL from either Connect Client or BUDDI
        /// </summary>
        /// <returns>URL</returns>

        private string GetURL ()
            {
            // A non-empty URL from the client API is used as is. Otherwise the region-based lookup
            // below is used.
            var url = m_ccApi.GetBuddiUrl ( "ProjectWiseWAC.URL" );
            if (!string.IsNullOrEmpty (url))
                return url;
            int id = MainWindow.GetBuddiRegion ();
            // The region number is cast to Region without a range check.
            return m_buddiClient.GetUrl ("ProjectWiseWAC.URL", (Region)id);
            }

        // Private Member
        private const Int32 s_closeButtonClickEvent = 0;
        private String m_url;
        private Task m_resizeTask;
        private CancellationTokenSource m_cancelationTokenSource = new CancellationTokenSource ();
        /// <summary>
        /// It stays 0 until Loaded runs. A resize before then sets the window to the bare modal
        /// height.
        /// </summary>
        private double m_gridDelta = 0;
        private BUDDIClient m_buddiClient = new BUDDIClient ();
        private ConnectClientAPI m_ccApi = new ConnectClientAPI ();

        // Event Handlers.
        private void CloseCommandBinding_Executed ( object sender, ExecutedRoutedEventArgs args ) => Close ();
        }
    }
