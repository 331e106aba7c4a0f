namespace Bentley.STS.Client.Chrome
{
    using System;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.Linq;
    using System.Linq.Expressions;
    using System.Runtime.InteropServices;
    using System.Windows;
    using System.Windows.Controls;
    using System.Windows.Navigation;

    using CefSharp;
    using Bentley.STS.Client.WPF.ViewModels;
    using Bentley.STS.Client.WPF;

    /// <summary>
    /// Interaction logic for ChromeSignOnControl.xaml
    /// </summary>
    public partial class ChromeSignOnControl : UserControl, INotifyPropertyChanged, IDisposable
    {
        #region Public properties

        // Using a DependencyProperty as the backing store for ImsRoot.  This enables animation, styling, binding, etc...
        public static readonly DependencyProperty ImsRootProperty = DependencyProperty.Register("ImsRoot", typeof(string), typeof(ChromeSignOnControl), new UIPropertyMetadata(string.Empty));
        public static readonly DependencyProperty ImsMetadataEndpointProperty = DependencyProperty.Register("ImsMetadataEndpoint", typeof(string), typeof(ChromeSignOnControl), new UIPropertyMetadata(string.Empty));
        public static readonly DependencyProperty AutoDetectOrganizationProperty = DependencyProperty.Register("AutoDetectOrganization", typeof(bool), typeof(ChromeSignOnControl), new UIPropertyMetadata(true));

        // Using a DependencyProperty as the backing store for SigningInStatusText.  This enables animation, styling, binding, etc...
        public static readonly DependencyProperty SigningInStatusTextProperty = DependencyProperty.Register("SigningInStatusText", typeof(string), typeof(ChromeSignOnControl), new UIPropertyMetadata(string.Empty));

        // Using a DependencyProperty as the backing store for SignInCompleteStatusText.  This enables animation, styling, binding, etc...
        public static readonly DependencyProperty SignInCompleteStatusTextProperty = DependencyProperty.Register("SignInCompleteStatusText", typeof(string), typeof(ChromeSignOnControl), new UIPropertyMetadata("~Done."));

        // Using a DependencyProperty as the backing store for ErrorTitle.  This enables animation, styling, binding, etc...
        public static readonly DependencyProperty ErrorTitleProperty = DependencyProperty.Register("ErrorTitle", typeof(string), typeof(ChromeSignOnControl), new UIPropertyMetadata("~Connection issues"));

        // Using a DependencyProperty as the backing store for ErrorText. This enables animation, styling, binding, etc...
        public static readonly DependencyProperty ErrorTextProperty = DependencyProperty.Register("ErrorText", typeof(string), typeof(ChromeSignOnControl), new UIPropertyMetadata("~Could not connect"));

        // Using a DependencyProperty as the backing store for ErrorConnectButton. This enables animation, styling, binding, etc...
        public static readonly DependencyProperty ErrorConnectButtonProperty = DependencyProperty.Register("ErrorConnectButton", typeof(string), typeof(ChromeSignOnControl), new UIPropertyMetadata("~Try Again"));

        // Using a DependencyProperty as the backing store for ProductId.  This enables animation, styling, binding, etc...
        public static readonly DependencyProperty ProductIdProperty = DependencyProperty.Register("ProductId", typeof(string), typeof(ChromeSignOnControl), new UIPropertyMetadata(string.Empty));

        // Using a DependencyProperty as the backing store for BrandingType.  This enables animation, styling, binding, etc...
        public static readonly DependencyProperty BrandingTypeProperty = DependencyProperty.Register("BrandingType", typeof(string), typeof(ChromeSignOnControl), new UIPropertyMetadata(string.Empty));

        #endregion

        #region Public events
        public event EventHandler<AuthenticationEventArgs> TokenReceived;
        public event EventHandler<Exception> ErrorOccured;
        public event EventHandler<Visibility> BrowserVisibilityStateChanged;
        public event EventHandler<MessageEventArgs> LogMessage;
        #endregion

        #region Implementation of INotifyPropertyChanged
        /// <summary>
        /// Raises the Property <see cref="PropertyChanged"/> event for the specified <paramref name="action"/>.
        /// </summary>
        /// <typeparam name="T">Type of property.</typeparam>
        /// <param name="action">Property that has been changed.</param>
        protected void RaisePropertyChanged<T>(Expression<Func<T>> action)
        {
            var propertyName = GetPropertyName(action);
            this.RaisePropertyChanged(propertyName);
        }

        /// <summary>
        /// Extracts property name from an expression.
        /// </summary>
        /// <typeparam name="T">Type of property.</typeparam>
        /// <param name="action">Property expression.</param>
        /// <returns>Property name.</returns>
        private static string GetPropertyName<T>(Expression<Func<T>> action)
        {
            return ((MemberExpression)action.Body).Member.Name;
        }

        /// <summary>
        /// Raises the Property <see cref="PropertyChanged"/> event for the specified <paramref name="propertyName"/>.
        /// </summary>
        /// <param name="propertyName">Name of the property for which the Property <see cref="PropertyChanged" /> event shall be raised.</param>
        private void RaisePropertyChanged(string propertyName)
        {
            if (null != this.PropertyChanged)
                this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Occurs when the value of a property has been changed.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
        #endregion

        #region Implementation of IDisposable

        /// <summary>
        /// Determines if <see cref="IDisposable.Dispose"/> has already been called.
        /// </summary>
        private bool _disposed;

        /// <summary>
        /// Returns true if the <see cref="UIElement"/> is in Design Mode.
        /// </summary>
        protected bool IsInDesignMode
        {
            get { return DesignerProperties.GetIsInDesignMode(new DependencyObject()); }
        }

        /// <summary>
        /// Implementation of <see cref="IDisposable"/>.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            // Suppress the system from calling the destructor
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The real implementation of <see cref="IDisposable"/>.
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            if (this._disposed)
                return;
            _disposed = true;
        }

        /// <summary>
        /// Finalizer.
        /// </summary>
        ~ChromeSignOnControl()
        {
            this.Dispose(false);
        }
        #endregion

        public ChromeSignOnControl()
        {
            InitializeComponent();

            this.ViewModel = new SingleSignOnControlViewModel();
            this.ViewModel.TokenReceived += (s, t) => ReportTokenReceived(t);
            this.ViewModel.ErrorOccured += (s, e) => ReportErrorOccured(e);
            this.ViewModel.BrowserVisibilityStateChanged += (s, e) => ReportBrowserVisibilityState(e);
            this.ViewModel.LogMessage += (s, e) => ReportLogMessage(e);
            this.ViewModel.UrlEvent += this.ViewModel_UrlEvent;

            this.DataContext = this.ViewModel;
        }

        /// <summary>
        /// Gets or sets the URL of the IMS environment.
        /// </summary>
        /// <value>
        /// The IMS root URI.
        /// </value>
        public string ImsRoot
        {
            get { return (string)this.GetValue(ImsRootProperty); }
            set { this.SetValue(ImsRootProperty, value); }
        }

        /// <summary>
        /// Gets or sets the metadata endpoint. If an Organization URL is given, the ImsMetadataEndpoint is ignored.
        /// </summary>
        /// <value>
        /// The metadata endpoint.
        /// </value>
        public string ImsMetadataEndpoint
        {
            get { return (string)this.GetValue(ImsMetadataEndpointProperty); }
            set { this.SetValue(ImsMetadataEndpointProperty, value); }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the login flow should attempt to retrieve Organization URLs from the email login.<para />
        /// If an Organization URL is given, the ImsMetadataEndpoint is ignored.
        /// </summary>
        /// <value>
        ///   <c>true</c> if organizations are detected automatically; otherwise, <c>false</c>.
        /// </value>
        public bool AutoDetectOrganization
        {
            get { return (bool)this.GetValue(AutoDetectOrganizationProperty); }
            set { this.SetValue(AutoDetectOrganizationProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Sign In Status Text.
        /// </summary>
        /// <value>
        /// The Status text while signing in.
        /// </value>
        public string SigningInStatusText
        {
            get { return (string)this.GetValue(SigningInStatusTextProperty); }
            set { this.SetValue(SigningInStatusTextProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Sign In Status Text when signed in.
        /// </summary>
        /// <value>
        /// The Status text when signed in.
        /// </value>
        public string SignInCompleteStatusText
        {
            get { return (string)this.GetValue(SignInCompleteStatusTextProperty); }
            set { this.SetValue(SignInCompleteStatusTextProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Sign In Error Status Text.
        /// </summary>
        /// <value>
        /// The Status text when errors occured.
        /// </value>
        public string ErrorText
        {
            get { return (string)this.GetValue(ErrorTextProperty); }
            set { this.SetValue(ErrorTextProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Sign In Error Title.
        /// </summary>
        /// <value>
        /// The Title of the message when errors occured.
        /// </value>
        public string ErrorTitle
        {
            get { return (string)this.GetValue(ErrorTitleProperty); }
            set { this.SetValue(ErrorTitleProperty, value); }
        }

        /// <summary>
        /// Gets or sets the Sign In Error Retry Button Text.
        /// </summary>
        /// <value>
        /// The string used on the button to retry connecting to IMS.
        /// </value>
        public string ErrorConnectButton
        {
            get { return (string)this.GetValue(ErrorConnectButtonProperty); }
            set { this.SetValue(ErrorConnectButtonProperty, value); }
        }

        /// <summary>
        /// Gets or sets the product identifier. This is used to display product specific information on the login page.
        /// </summary>
        /// <value>
        /// The product identifier.
        /// </value>
        public string ProductId
        {
            get { return (string)this.GetValue(ProductIdProperty); }
            set { this.SetValue(ProductIdProperty, value); }
        }

        /// <summary>
        /// Gets or sets the branding type. This is used to determine whether to display new or old branding on the login page.
        /// Valid options at time of writing are: technology, standard, or empty string.
        /// </summary>
        /// <value>
        /// The branding type.
        /// </value>
        public string BrandingType
        {
            get { return (string)this.GetValue(BrandingTypeProperty); }
            set { this.SetValue(BrandingTypeProperty, value); }            
        }

        /// <summary>
        /// Updates the Component based on the specified endpoints.
        /// </summary>
        public void Update()
        {
            // Activate the component and start sign and acquire the token
            var options = new SSOOptions
            {
                Root = this.ImsRoot,
                MetadataEndpoint = this.ImsMetadataEndpoint,
                AutoDetectOrganization = this.AutoDetectOrganization,
                SigningInStatus = this.SigningInStatusText,
                SignInCompleteStatus = this.SignInCompleteStatusText,
                ErrorConnectButton = this.ErrorConnectButton,
                ErrorText = this.ErrorText,
                ErrorTitle = this.ErrorTitle,
                ProductId = this.ProductId,
                BrandingType = this.BrandingType,
            };
            ViewModel.SingledSignOnControlLoadedCommand.Execute(options);

        }

        /// <summary>
        /// Gets or sets the data context.
        /// </summary>
        /// <value>
        /// The view models.
        /// </value>
        private SingleSignOnControlViewModel ViewModel { get; set; }

        /// <summary>
        /// Raises the event for the token received.
        /// </summary>
        /// <param name="args">The args.</param>
        private void ReportTokenReceived(AuthenticationEventArgs args)
        {
            if (null != this.TokenReceived)
                this.TokenReceived(this, args);
        }

        /// <summary>
        /// Raises the event for when an error occured.
        /// </summary>
        /// <param name="exception">The exception.</param>
        private void ReportErrorOccured(Exception exception)
        {
            if (null != this.ErrorOccured)
                this.ErrorOccured(this, exception);
        }

        /// <summary>
        /// Raise the event for the browser visibility state.
        /// </summary>
        /// <param name="browserVisibility">The page status indicator.</param>
        private void ReportBrowserVisibilityState(Visibility browserVisibility)
        {
            if (null != this.BrowserVisibilityStateChanged)
                this.BrowserVisibilityStateChanged(this, browserVisibility);
        }

        /// <summary>
        /// Raises the event for a log message.
        /// </summary>
        /// <param name="args">The args.</param>
        private void ReportLogMessage(MessageEventArgs args)
        {
            if (null != this.LogMessage)
                this.LogMessage(this, args);
        }

        /// <summary>
        /// Handles the Loaded event of the UserControl control.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">The <see cref="RoutedEventArgs" /> instance containing the event data.</param>
        private void UserControl_Loaded(object sender, RoutedEventArgs e)
        {
            if (DesignerProperties.GetIsInDesignMode(this))
                return;

            this.Update();
        }

        private void ViewModel_UrlEvent(string url)
        {
            Browser.Load(url);
        }

        /// <summary>
        /// Handles the load completed event of the browser.
        /// </summary>
        /// <param name="sender">The sender.</param>
        /// <param name="e">The <see cref="NavigationEventArgs" /> instance containing the event data.</param>
        private void Browser_OnLoadCompleted(object sender, NavigationEventArgs e)
        {
        }

        private void Browser_OnLoaded(object sender, RoutedEventArgs e)
        {
            
        }

        private void Browser_OnNavigated(object sender, NavigationEventArgs e)
        {
            ReportLogMessage(new MessageEventArgs($"OnNavigated: {e.Uri}"));
        }

        private void Browser_OnNavigating(object sender, NavigatingCancelEventArgs e)
        {
            ReportLogMessage(new MessageEventArgs($"Navigating: {e.Uri}"));
            if (e.Uri.ToString().StartsWith("sso://wsfed_desktop/"))
            {
                e.Cancel = true;
                ReportLogMessage(new MessageEventArgs("Canceling sso navigation"));
            }
        }

        private void Browser_LoadingStateChanged(object sender, LoadingStateChangedEventArgs e)
        {
            ReportLogMessage(new MessageEventArgs($"LoadingStateChanged"));
        }

        private void Browser_FrameLoadEnd(object sender, FrameLoadEndEventArgs e)
        {
            ReportLogMessage(new MessageEventArgs($"FrameLoadEndEventArgs: {e.Url}"));
            e.Frame.GetSourceAsync().ContinueWith(taskHtml => 
            {
                var html = taskHtml.Result;
                this.ViewModel.DetectTokenPresentString(html);
            });
        }

        private void UserControl_Loaded_1(object sender, RoutedEventArgs e)
        {
            UserControl_Loaded(null, null);
        }

        #region IOleServiceProvider

        /// <summary>
        /// Provides a conduit through which the browser provides services to client objects.
        /// </summary>
        [ComImport,
            Guid("6D5140C1-7436-11CE-8034-00AA006009FA"),
            InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
        public interface IOleServiceProvider
        {
            /// <summary>
            /// Called to retrieve a pointer to a particular service.
            /// </summary>
            /// <param name="guidService">The service GUID.</param>
            /// <param name="riid">The interface GUID.</param>
            /// <param name="ppvObject">The service which is to be provided.</param>
            /// <returns>The QueryService return value.</returns>
            [PreserveSig]
            int QueryService([In] ref Guid guidService, [In] ref Guid riid,
                [MarshalAs(UnmanagedType.IDispatch)] out object ppvObject);
        }
        #endregion
    }
}
