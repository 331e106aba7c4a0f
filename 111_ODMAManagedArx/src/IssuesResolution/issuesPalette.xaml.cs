/*
 * Hosts a web page inside a WPF palette. The page runs in a WebView2 control that lives in a
 * separate application domain and is reached only through PWAppDomainManager calls on a proxy. The
 * constructor creates that domain and proxy and subscribes to its events. Page_Loaded then sets up
 * the core environment, the before-ensure event queues EnsureCoreWebView2Async, and the
 * core-initialized event marks the view ready and applies the stored project id, which navigates
 * to the issues page. Messages from the page drive element selection, return selection properties,
 * or capture and send a screenshot attachment. A one-second timer keeps the hosted window's size
 * matched to its parent palette.
 */
using FeatureTracking;
using IssuesResolution;
using ODMAManagedArx;
using static ODMAManagedArx.odmaClient;
using PWAssemblyHosting;
using ProjectWise.Integrations.Common;
using ProjectWise.Integrations.Common.IRS;
using ProjectWise.Integrations.Common.UI;
using ProjectWise.Integrations.Common.Utils;
using IssuesPresentation.Controls;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.IO;
using System.Runtime.Remoting.Messaging;
using System.Web.Script.Serialization;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

namespace IssuesResolution
{
    /// <summary>
    /// Interaction logic for IssuesPalette.xaml
    /// </summary>
    public partial class IssuesPalette : UserControl, IDisposable
    {
        /// <summary>
        /// Created in the constructor and started only when the control becomes visible. Each tick
        /// resizes the hosted window to match its parent.
        /// </summary>
        private DispatcherTimer _dispatcherTimer;
        private AcadIssueElementSelector _elementSelector;
        /// <summary>
        /// Owns the separate application domain. Every call to the web view goes through this
        /// manager, using the two ids below.
        /// </summary>
        private PWAppDomainManager _appDomainManager;
        private string _webViewAppDomainId;
        private string _webViewProxyId;
        /// <summary>
        /// Stays false until the core-initialized callback runs. Until then CurrentProjectId only
        /// stores the value and does not navigate.
        /// </summary>
        private bool _webViewReady = false;
        /// <summary>
        /// The fragment-only path is combined with the base URL. The project id is placed at {0} by
        /// string.Format without escaping.
        /// </summary>
        private const string IssuesUrlFormat = "#/desktop/{0}/type/Field%20Data?discipline=issue";
        private const string IssueFormsUrlBuddi = "RegisterViewFormsService.Url";
        /// <summary>
        /// The element currently placed in hostGrid. It is swapped for a fresh proxy element on
        /// each navigation.
        /// </summary>
        private System.Windows.UIElement _webView;
        private string _currentProjectId;

        public string CurrentProjectId
        {
            get => _currentProjectId;
            // The setter always stores the value first. It navigates only when the view is ready,
            // so later assignments, including the one from webView_CoreInitialized, reuse the
            // stored id.
            set
            {
                _currentProjectId = value;
                if(_appDomainManager.Invoke<bool>(_webViewAppDomainId, _webViewProxyId, "IsWebViewInvalid") || !_webViewReady)
                {
                    // We have to wait until core webview is initialized
                    // Callin webView.source fails if called before
                    return;
                }
                if (!string.IsNullOrEmpty(_currentProjectId))
                {
                    // A null or empty base URL falls through to the blank-page branch, just like
                    // an empty project id.
                    var baseUrl = ConnectClient.Instance.GetBuddiUrl(IssueFormsUrlBuddi);
                    if (!string.IsNullOrEmpty(baseUrl))
                    {
                        NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_DEBUG, $"IRS-web: set URL to {new Uri(new Uri(baseUrl), string.Format(IssuesUrlFormat, _currentProjectId))}");
                        // The relative part starts with "#", so standard URI resolution keeps the
                        // base's path and query and replaces only the fragment.
                        var newUrl = new Uri(new Uri(baseUrl), string.Format(IssuesUrlFormat, _currentProjectId));
                        _appDomainManager.Invoke(_webViewAppDomainId, _webViewProxyId, "SetSource", new object[] { newUrl });
                        // The old element is removed before the new proxy element is added, so
                        // hostGrid holds one web view element after each navigation.
                        hostGrid.Children.Remove(_webView);
                        _webView = _appDomainManager.GetProxyAsFrameworkElement(_webViewAppDomainId, _webViewProxyId);
                        hostGrid.Children.Add(_webView);
                        hostGrid.Visibility = Visibility.Visible;
                        hostMsg.Visibility = Visibility.Collapsed;
                        return;
                    }
                }
                // Reached when the project id or the base URL is empty. The view shows a blank
                // page and the message panel is shown in place of the grid.
                NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_DEBUG, $"IRS-web: set URL to empty page");
                _appDomainManager.Invoke(_webViewAppDomainId, _webViewProxyId, "SetSource", new object[] { new Uri("about:blank") });
                hostGrid.Visibility = Visibility.Collapsed;
                hostMsg.Visibility = Visibility.Visible;
            }
        }

        public IssuesPalette()
        {
            this._elementSelector = new AcadIssueElementSelector();
            _appDomainManager = new PWAppDomainManager();
            // The domain and proxy are created, and both listeners attached, before
            // InitializeComponent, so the ids and subscriptions exist before any XAML event
            // handler can run.
            _webViewAppDomainId = _appDomainManager.Load("IssuesPaletteDomain", "PWWebView2.WinForms.Wrapper.dll.config");
            _webViewProxyId = _appDomainManager.CreateProxy(_webViewAppDomainId, "PWWebView2.WinForms.Wrapper.dll", "PWWebView2.WinForms.Wrapper.MainControl");
            _appDomainManager.AddListener(_webViewAppDomainId, _webViewProxyId, "Subscribe_WebViewCoreInitialized" , (Action)webView_CoreInitialized);
            _appDomainManager.AddListener<string>(_webViewAppDomainId, _webViewProxyId, "Subscribe_WebMessageReceived", (Action<string>)webView_WebMessageReceived);

            InitializeComponent();

            _dispatcherTimer = new DispatcherTimer();
            _dispatcherTimer.Tick += dispatcherTimer_Tick;
            // The interval is set here, but the timer does not start until Page_IsVisibleChanged
            // sees the control become visible.
            _dispatcherTimer.Interval = new TimeSpan(0, 0, 1);
        }


        protected virtual void Dispose(bool disposing)
        {

        }
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Setting the property to its own stored value re-runs the setter now that _webViewReady
        /// is true. That performs the navigation that was skipped earlier.
        /// </summary>
        private void webView_CoreInitialized()
        {
            NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_DEBUG, $"IRS-web: web view core initialized start");
            _webViewReady = true;
            CurrentProjectId = _currentProjectId;
            NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_DEBUG, $"IRS-web: web view core initialized end");
        }

        /// <summary>
        /// Each message is JSON that deserializes into a Type and Data. Unrecognised types are
        /// ignored, and any failure is logged at error level with full detail at debug level, so no
        /// exception leaves this handler.
        /// </summary>
        private void webView_WebMessageReceived(string msg)
        {
            try
            {
                var serializer = new JavaScriptSerializer();
                var wmsg = serializer.Deserialize<WebMessageIn>(msg);
                if (wmsg.Type == "Forms.Message.FIT_TO_VIEW")
                {
                    // Data is read as an issue, and the selector selects the AutoCAD element that
                    // issue refers to.
                    var issueToFit = wmsg.Data.AsIssue();
                    _elementSelector.SelectElement(issueToFit);
                }
                else if (wmsg.Type == "Forms.Message.NEW_FORM_OPENED")
                {
                    // Replies on the same channel with the selection details for the issue,
                    // serialized to JSON and posted back into the page.
                    var response = new WebMessageOut("Forms.Message.ADD_PROPERTIES_TO_OPEN_ISSUE",
                        _elementSelector.GetSelectionInst(wmsg.Data.AsIssue()));
                    _appDomainManager.Invoke(_webViewAppDomainId, _webViewProxyId, "PostWebMessageAsJson", new object[] { serializer.Serialize(response) });
                }
                else if (wmsg.Type == "Forms.Message.CAPTURE_VIEW_CLICKED")
                {
                    // The inner try logs capture failures with their own message. The user
                    // cancelling the dialog is not an error and simply posts nothing.
                    try
                    {
                        var captureImageProvider = new AcadImageProvider();
                        var originalImage = captureImageProvider.GetImage();

                        var pngBytes = ImageEditor.EditImage(originalImage);
                        // A null result from the editor ends the handler without showing the
                        // naming dialog or posting anything.
                        if (pngBytes == null)
                        {
                            return;
                        }

                        var base64File = ImageConvertUtils.ToBase64(pngBytes, false);
                        // The name defaults to the drawing-layout-timestamp text from the image
                        // provider, and the user can edit it in the dialog.
                        var item = new BasicItemVm()
                        {
                            Name = captureImageProvider.ImageName
                        };

                        // The AutoCAD main window handle is passed in, so the dialog opens tied to
                        // that window.
                        var dlg = new BasicItemForm(Autodesk.AutoCAD.ApplicationServices.Core.Application.MainWindow.Handle);
                        dlg.btnOkText = ODMAManagedArx.LocalizedStrings.OK_Content;
                        dlg.btnCancelText = ODMAManagedArx.LocalizedStrings.Cancel_Content;
                        dlg.lblNameText = ODMAManagedArx.LocalizedStrings.Name__;
                        dlg.lblDescriptionText = ODMAManagedArx.LocalizedStrings.Caption__;
                        dlg.Title = ODMAManagedArx.LocalizedStrings.ImageEditor_Create_Attachment;
                        dlg.Height = 200;
                        dlg.SizeToContent = SizeToContent.Width;
                        // The name typed in the dialog is checked with ValidateAttachName, which
                        // rejects characters that are not allowed in file names.
                        dlg.ValidateName = ValidateAttachName;
                        dlg.DataContext = item;
                        // ShowDialog returns a nullable bool, so comparing it with true treats
                        // both null and false as cancel.
                        if (true == dlg.ShowDialog())
                        {
                            var data = new Dictionary<string, object>();
                            data["base64File"] = base64File;
                            // The ".png" extension is added here because the dialog edits only the
                            // bare name.
                            data["fileName"] = item.Name + ".png";
                            data["caption"] = item.Description;
                            var message = new WebMessageOut("Forms.Message.ADD_NEW_ATTACHMENT", data);
                            var newForm_newAttachment = serializer.Serialize(message);
                            _appDomainManager.Invoke(_webViewAppDomainId, _webViewProxyId, "PostWebMessageAsJson", new object[] { newForm_newAttachment });
                        }

                    }
                    catch (Exception ex)
                    {
                        NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_ERROR, $"Failed to create attachment: {ex.Message}");
                        NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_DEBUG, $"Failed to create attachment: {ex.ToString()}");
                    }
                }
            }
            catch (Exception ex)
            {
                NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_ERROR, $"Failed to handle IRS - web message: {ex.Message}");
                NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_DEBUG, $"Failed to handle IRS - web message: {ex.ToString()}");
            }
        }

        void Page_IsVisibleChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Setting NaN clears any fixed size, so WPF sizes the control from its container.
            Width = double.NaN;
            Height = double.NaN;

            switch (e.NewValue)
            {
                // The pattern match fires only for a boxed true, and only if the timer exists.
                // Becoming hidden leaves the timer running.
                case bool isVisible when isVisible && _dispatcherTimer != null:
                    // We're visible - start the timer 
                    _dispatcherTimer.Start();
                    break;
            }
        }


        /// <summary>
        /// Runs when the web view raises its before-ensure event. The ensure call is queued to this
        /// control's dispatcher instead of running inside the event callback.
        /// </summary>
        private void CoreEnvironmentBeforeEnsure()
        {
            this.Dispatcher.BeginInvoke((Action)(() =>
            {
                _appDomainManager.Invoke(_webViewAppDomainId, _webViewProxyId, "EnsureCoreWebView2Async");
            }));
        }

        /// <summary>
        /// Returns false and shows a message if the name contains any character that is not allowed
        /// in file names. For example, "a/b" fails on '/'. An empty name passes this check.
        /// </summary>
        bool ValidateAttachName(string fileName)
        {
            if (fileName.IndexOfAny(Path.GetInvalidFileNameChars()) > -1)
            {
                MessageBox.Show(LocalizedStrings.IssuesPalette_FileNameCannotContainChars, LocalizedStrings.Error);
                return false;
            }

            return true;
        }

        void Page_Loaded(object sender, RoutedEventArgs e)
        {
            //Data set little local as write access is not guaranteeded by UAC
            var userDataFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), @"Bentley\ProjectWise\IRSWebView");
            NativeMethods.writeLogMessage(LOGGER_SEVERITY.LOG_DEBUG, $"IRS-web: web view core before environment creation into {userDataFolder}");
            // The listener is attached before SetupCoreEnvironment is called, so it is already in
            // place if setup raises the event.
            _appDomainManager.AddListener(_webViewAppDomainId, _webViewProxyId, "Subscribe_coreEnvironmentBeforeEnsure", (Action)CoreEnvironmentBeforeEnsure);
            _appDomainManager.Invoke(_webViewAppDomainId, _webViewProxyId, "SetupCoreEnvironment", new object[] { userDataFolder });
        }

        private void dispatcherTimer_Tick(object sender, EventArgs e)
        {
            // When the issues resolution tool is docked the content extends 1 or 2 pixels outside the windows grid
            var hwndSource = PresentationSource.FromVisual(this) as System.Windows.Interop.HwndSource;
            // No way how to get hwndSource from Page
            if (hwndSource == null)
                return;
            
            // Works on the native parent window of this control's HWND. If there is no parent,
            // nothing changes.
            var parentPalette = Win32.GetParent(hwndSource.Handle);
            if (parentPalette != IntPtr.Zero)
            {
                var parentPlacement = Win32.WINDOWPLACEMENT.Default;
                Win32.GetWindowPlacement(parentPalette, ref parentPlacement);
                var childPlacement = ProjectWise.Integrations.Common.Utils.Win32.WINDOWPLACEMENT.Default;
                Win32.GetWindowPlacement(hwndSource.Handle, ref childPlacement);

                // Only width and height are compared, but when either differs the parent's whole
                // placement, position included, is copied onto the child window.
                if (childPlacement.NormalPosition.Width != parentPlacement.NormalPosition.Width ||
                    childPlacement.NormalPosition.Height != parentPlacement.NormalPosition.Height)
                {
                    Win32.SetWindowPlacement(hwndSource.Handle, ref parentPlacement);
                }
            }
        }
    }
}
