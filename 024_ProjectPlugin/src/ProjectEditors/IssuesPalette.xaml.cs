/*
 * Hosts the web-based issues panel in a WPF window. The WebView2 control lives in a separate app
 * domain, reached through PWAppDomainManager by domain id, proxy id and method-name strings. The
 * constructor loads that domain, creates the proxy and subscribes to the core-initialized and
 * web-message callbacks. On load, the core environment is set up, and its before-ensure callback
 * queues EnsureCoreWebView2Async. Once the core is initialized, the ready flag is set and the
 * application is asked to reload the issues project. The CurrentProjectId setter then navigates
 * the web view. Page messages drive Revit element selection, issue property handoff and view
 * capture to attachments.
 */
using IssuesPresentation.Controls;
using System;
using System.ComponentModel;
using System.Windows;
using System.IO;
using System.Web.Script.Serialization;
using PwdiProjectPresentation;
using PwdiProjectPresentation.ConnectClient;
using Ump = PwdiProjectPresentation.Messages.Ump;
using ProjectWise.Integrations.Common.IRS;
using ProjectWise.Integrations.Common.UI;
using ProjectWise.Integrations.Common.Utils;
using PWAssemblyHosting;
using ProjectPlugin.IssuesResolution;

namespace ProjectPlugin.ProjectEditors
{
    /// <summary>
    /// Interaction logic for IssuesPalette.xaml
    /// </summary>
    internal partial class IssuesPalette : Window
    {
        /// <summary>
        /// Timer to sync size and position with webview window (longstanding issue with WPF and win32)
        /// </summary>
        private System.Windows.Threading.DispatcherTimer _dispatcherTimer;
        /// <summary>
        /// Element selector
        /// </summary>
        private RevitIssueElementSelector _elementSelector;
        /// <summary>
        /// Every call into the web view passes both _webViewAppDomainId and _webViewProxyId through
        /// this manager; the ids come from Load and CreateProxy in the constructor.
        /// </summary>
        private PWAppDomainManager _appDomainManager;
        private string _webViewAppDomainId;
        private string _webViewProxyId;
        /// <summary>
        /// Set only in webView_CoreInitialized; until then the CurrentProjectId setter stores the
        /// id but does not navigate.
        /// </summary>
        private bool _webViewReady;
        /// <summary>
        /// The proxy element currently placed in hostGrid; it is replaced on each successful
        /// navigation.
        /// </summary>
        private UIElement _webView;
        /// <summary>
        /// The project id fills {0}. The result starts with '#' and is resolved against the base
        /// URL, so the base path is kept and the whole route, query included, sits in the fragment.
        /// </summary>
        private const string IssuesUrlFormat = "#/desktop/{0}/type/Field%20Data?discipline=issue";
        /// <summary>
        /// Key passed to ConnectClient.GetBuddiUrl to get the base address of the issues web app.
        /// </summary>
        private const string IssueFormsUrlBuddi = "RegisterViewFormsService.Url";
        private string _currentProjectId;

        /// <summary>
        /// Current project
        /// </summary>
        public string CurrentProjectId
        {
            get { return _currentProjectId; }
            set
            {
                // The id is stored before any checks, so it is kept even when the web view cannot
                // navigate yet.
                _currentProjectId = value;

                // An invalid or not-yet-ready web view returns early and leaves the grid and
                // message visibility unchanged.
                if (_appDomainManager.Invoke<bool>(_webViewAppDomainId, _webViewProxyId, "IsWebViewInvalid") || !_webViewReady)
                {
                    return;
                }

                if (!string.IsNullOrEmpty(_currentProjectId))
                {
                    // If either the project id or the base URL is empty, control falls through to
                    // the blank page below.
                    var url = ConnectClient.Instance.GetBuddiUrl(IssueFormsUrlBuddi);
                    if (!string.IsNullOrEmpty(url))
                    {
                        Ump.Provider.WriteInfo("IRS-web: set URL to " + new Uri(new Uri(url), string.Format(IssuesUrlFormat, _currentProjectId)));
                        var issueUrl = new Uri(new Uri(url), string.Format(IssuesUrlFormat, _currentProjectId));
                        _appDomainManager.Invoke(_webViewAppDomainId, _webViewProxyId, "SetSource", issueUrl);
                        // After navigation the host element is swapped for a freshly fetched proxy
                        // element, so hostGrid keeps one web view child.
                        hostGrid.Children.Remove(_webView);
                        _webView = _appDomainManager.GetProxyAsFrameworkElement(_webViewAppDomainId, _webViewProxyId);
                        hostGrid.Children.Add(_webView);
                        // A loaded issues page shows the web host and hides the placeholder
                        // message.
                        hostGrid.Visibility = Visibility.Visible;
                        hostMsg.Visibility = Visibility.Collapsed;
                        return;
                    }
                }

                Ump.Provider.WriteInfo("IRS-web: set URL to empty page");
                // With no project or no URL the web view is pointed at about:blank and the message
                // is shown instead of the grid.
                _appDomainManager.Invoke(_webViewAppDomainId, _webViewProxyId, "SetSource", new Uri("about:blank"));
                hostGrid.Visibility = Visibility.Collapsed;
                hostMsg.Visibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="application">Application</param>
        public IssuesPalette(ProjectPlugin.Application application)
        {
            Ump.Provider.WriteInfo("IRS-web: issues palette constructor start");

            _elementSelector = new RevitIssueElementSelector();

            _appDomainManager = new PWAppDomainManager();
            // Loads the separate app domain whose id every later call must pass.
            _webViewAppDomainId = _appDomainManager.Load("IssuesPaletteDomain", "PWWebView2.WinForms.Wrapper.dll.config", null);
            _webViewProxyId = _appDomainManager.CreateProxy(_webViewAppDomainId, "PWWebView2.WinForms.Wrapper.dll", "PWWebView2.WinForms.Wrapper.MainControl", null);
            // The casts fix the delegate types for the listeners: no argument for core
            // initialization, the message string for web messages.
            _appDomainManager.AddListener(_webViewAppDomainId, _webViewProxyId, "Subscribe_WebViewCoreInitialized", (Action)webView_CoreInitialized);
            _appDomainManager.AddListener(_webViewAppDomainId, _webViewProxyId, "Subscribe_WebMessageReceived", (Action<string>)webView_WebMessageReceived);

            this.InitializeComponent();
            _dispatcherTimer = new System.Windows.Threading.DispatcherTimer();
            _dispatcherTimer.Tick += dispatcherTimer_Tick;
            // Ticks once per second; started in Page_IsVisibleChanged when the window becomes
            // visible.
            _dispatcherTimer.Interval = new TimeSpan(0, 0, 1);

            Ump.Provider.WriteInfo("IRS-web: issues palette constructor end");

            // Application is needed later, when the web view core finishes initializing and the
            // issues project is reloaded.
            if (application == null)
                throw new ArgumentNullException("application");
            Application = application;
        }

        /// <summary>
        /// Used as the attachment dialog's ValidateName. It rejects names with characters not
        /// allowed in file names, shows an error box and returns false; the ".png" extension is
        /// added later.
        /// </summary>
        public bool ValidateAttachName(string fileName)
        {
            if (fileName.IndexOfAny(Path.GetInvalidFileNameChars()) > -1)
            {
                Ump.Provider.MsgBox(PwdiProjectPresentation.LocalizedStrings.PSFileNameCannotContainChars, LocalizedStrings.Error,
                    MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }
            return true;
        }

        private void webView_CoreInitialized()
        {
            Ump.Provider.WriteInfo("IRS-web: web view core initialized start");
            // From here on the CurrentProjectId setter may navigate the web view.
            _webViewReady = true;
            Application.ReloadIssuesProject();
            Ump.Provider.WriteInfo("IRS-web: web view core initialized end");
        }

        private void webView_WebMessageReceived(string msg)
        {
            try
            {
                var serializer = new JavaScriptSerializer();
                // The same serializer later serializes the outgoing messages, including the base64
                // attachment, so this limit applies to both directions.
                serializer.MaxJsonLength = 0x01000000; // 16Mb
                var message = serializer.Deserialize<WebMessageIn>(msg);
                // Only the three message types below are handled; any other type is ignored.
                if (message.Type == "Forms.Message.FIT_TO_VIEW")
                {
                    // Selects the Revit element tied to the issue in the page's payload.
                    _elementSelector.SelectElement(message.Data.AsIssue());
                }
                else if (message.Type == "Forms.Message.NEW_FORM_OPENED")
                {
                    // Replies to a newly opened form with properties of the current selection for
                    // that issue, posted back to the page as JSON.
                    var messageAdd = new WebMessageOut("Forms.Message.ADD_PROPERTIES_TO_OPEN_ISSUE", _elementSelector.GetSelectionInst(message.Data.AsIssue()));
                    _appDomainManager.Invoke(_webViewAppDomainId, _webViewProxyId, "PostWebMessageAsJson", serializer.Serialize(messageAdd));
                }
                else if (message.Type == "Forms.Message.CAPTURE_VIEW_CLICKED")
                {
                    // Attachment failures are caught here and logged as errors, apart from the
                    // outer handler's warning.
                    try
                    {
                        var imageProvider = new RevitImageProvider();
                        // A null edit result means no image came back from the editor, and nothing
                        // is posted.
                        var imageEditResult = ImageEditor.EditImage(imageProvider.GetImage());
                        if (imageEditResult != null)
                        {
                            string base64 = ImageConvertUtils.ToBase64(imageEditResult, false);
                            // The image provider's name is the default attachment name; the dialog
                            // lets the user change it and add a caption.
                            var attVm = new BasicItemVm() { Name = imageProvider.ImageName };
                            var attForm = new BasicItemForm(ProjectPlugin.Application.MainWindow)
                            {
                                btnOkText = LocalizedStrings.Ok_Content,
                                btnCancelText = LocalizedStrings.Cancel_Content,
                                lblNameText = PwdiProjectPresentation.LocalizedStrings.Name__,
                                lblDescriptionText = PwdiProjectPresentation.LocalizedStrings.Caption__,
                                Title = PwdiProjectPresentation.LocalizedStrings.AttachmentsNodeVm_AttachCmdExecute_Create_attachment,
                                Height = 200,
                                SizeToContent = SizeToContent.Width,
                                ValidateName = ValidateAttachName,
                                DataContext = attVm
                            };
                            // ShowDialog returns true only when the user confirms; cancelling
                            // posts nothing.
                            if (attForm.ShowDialog() == true)
                            {
                                // The payload holds the edited image as base64, the chosen name
                                // with ".png" appended, and the caption from the dialog's
                                // Description.
                                var data = new System.Collections.Generic.Dictionary<string, object>
                                {
                                    {"base64File", base64},
                                    {"fileName", attVm.Name + ".png"},
                                    {"caption", attVm.Description}
                                };
                                var msgAttachment = new WebMessageOut("Forms.Message.ADD_NEW_ATTACHMENT", data);
                                var attachmentMessageJson = serializer.Serialize(msgAttachment);
                                _appDomainManager.Invoke(_webViewAppDomainId, _webViewProxyId, "PostWebMessageAsJson", attachmentMessageJson);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        Ump.Provider.WriteError("Failed to create attachment: " + ex.Message);
                        Ump.Provider.WriteInfo("Failed to create attachment: " + ex.ToString());
                    }
                }
            }
            catch (Exception e)
            {
                // Any failure, including malformed JSON, is logged as a warning instead of
                // escaping the callback from the web view domain.
                Ump.Provider.WriteWarning("Failed to handle IRS-web message: " + e.Message);
                Ump.Provider.WriteInfo("Failed to handle IRS-web message: " + e.ToString());
            }
        }

        private ProjectPlugin.Application Application { get; set; }

        /// <summary>
        /// Each visibility change resets Width and Height to NaN for automatic sizing; becoming
        /// visible also starts the sync timer.
        /// </summary>
        private void Page_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            Width = double.NaN;
            Height = double.NaN;
            if (e.NewValue is bool && (bool)e.NewValue && _dispatcherTimer != null)
            {
                _dispatcherTimer.Start();
            }
        }

        /// <summary>
        /// Raised from the web view domain during core environment setup; BeginInvoke queues the
        /// ensure call on this window's dispatcher instead of running it inside the callback.
        /// </summary>
        private void CoreEnvironmentBeforeEnsure()
        {
            Ump.Provider.WriteInfo("IRS-web: web view core before ensure");
            Dispatcher.BeginInvoke(new Action(() =>
            {
                Ump.Provider.WriteInfo ("IRS-web: web view core calling ensure async");
                _appDomainManager.Invoke(_webViewAppDomainId, _webViewProxyId, "EnsureCoreWebView2Async");
            }));
        }

        private void Page_Loaded(object sender, RoutedEventArgs e)
        {
            Ump.Provider.WriteInfo("IRS-web: issues palette loaded start");

            // User data folder for the web view environment under the local application data
            // folder.
            var environmentFolderPath = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "Bentley\\ProjectWise\\IRSWebView");

            Ump.Provider.WriteInfo("IRS-web: web view core before environment creation into " + environmentFolderPath);
            // The listener is attached before SetupCoreEnvironment so it is in place if setup
            // raises the before-ensure callback.
            _appDomainManager.AddListener(_webViewAppDomainId, _webViewProxyId, "Subscribe_coreEnvironmentBeforeEnsure", (Action)CoreEnvironmentBeforeEnsure);
            _appDomainManager.Invoke(_webViewAppDomainId, _webViewProxyId, "SetupCoreEnvironment", environmentFolderPath);

            Ump.Provider.WriteInfo("IRS-web: put web view into host control");
            Ump.Provider.WriteInfo("IRS-web: issues palette loaded end");
        }

        /// <summary>
        /// Compares this window's normal-position size with its parent's and, when width or height
        /// differs, copies the parent's whole placement, position included.
        /// </summary>
        void dispatcherTimer_Tick(object sender, EventArgs e)
        {
            // Sync our window size with webview window
            var w = PresentationSource.FromVisual(this) as System.Windows.Interop.HwndSource;
            // There is no HwndSource until the window has a native handle, so the tick does
            // nothing then.
            if (w == null)
                return;
            var parent = Win32.GetParent(w.Handle);
            if (parent != IntPtr.Zero)
            {
                var parentPlacement = Win32.WINDOWPLACEMENT.Default;
                Win32.GetWindowPlacement(parent, ref parentPlacement);
                var ourPlacement = Win32.WINDOWPLACEMENT.Default;
                Win32.GetWindowPlacement(w.Handle, ref ourPlacement);
                if ((ourPlacement.NormalPosition.Width != parentPlacement.NormalPosition.Width ||
                     ourPlacement.NormalPosition.Height != parentPlacement.NormalPosition.Height))
                {
                    Win32.SetWindowPlacement(w.Handle, ref parentPlacement);
                }
            }
        }

        private void Window_Closing(object sender, CancelEventArgs e)
        {
            // Closing is cancelled and the window only hidden, so the window and its web view
            // domain stay alive for the next show.
            e.Cancel = true;
            HideWindow();
        }

        /// <summary>
        /// Hide this obstructive window
        /// </summary>
        public void HideWindow()
        {
            Hide();
        }
    }
}
