/*
 * Runs an OAuth authorization-code sign-in inside a WPF WebBrowser and reports the signed-in user
 * back to a dialog. The constructor ends any existing WinINet browser session and points the
 * browser at the service's authorize page. OnNavigating watches each navigation for the redirect
 * address: an authorization code starts a token request through ConnectionTokenRetriever, and an
 * error result closes the dialog. OnTokenReceived then uses the access token to fetch the user's
 * profile, and OnProfileReceived closes the dialog. The three visibility properties switch between
 * the loading, error and browser panels as these steps advance.
 */
using System;
using System.ComponentModel;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Navigation;
using System.Windows.Threading;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Command;
using Bentley.CONNECT.Analytics.UploadServiceConfig.Resources;
using Bentley.CONNECT.Analytics.UploadServiceConfigCommon;
using Newtonsoft.Json.Linq;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel
    {
    /// <summary>
    /// Dialog content that owns the sign-in browser's state; DoneWithBrowser,
    /// AuthenticationUserName and AuthenticationPassword are the results it exposes once
    /// RequestClose is raised.
    /// </summary>
    public class AuthenticationBrowserViewModel : IDialogContentViewModel, INotifyPropertyChanged
        {
        /// <summary>
        /// Service id and interface id passed to QueryService in OnNavigated to reach the browser
        /// object behind the hosted document.
        /// </summary>
        private static readonly Guid SID_SWebBrowserApp = new Guid("0002DF05-0000-0000-C000-000000000046"); 
        private static readonly Guid IID_IWebBrowser2 = new Guid("D30C1661-CDAF-11D0-8A3E-00C04FC9E26E");

        /// <summary>
        /// Sent as client_id both in the authorize URL and in the token request body, so the two
        /// requests name the same client.
        /// </summary>
        private const string ClientId = "YOUR-CLIENT-ID";
        /// <summary>
        /// Non-web redirect target; OnNavigating recognises it by prefix and cancels the
        /// navigation, so the browser never has to load this scheme.
        /// </summary>
        private const string RedirectUrl = "pw://oauth-response";

        /// <summary>
        /// Option passed to InternetSetOption with no handle and no buffer in the constructor.
        /// </summary>
        private const int InternetOptionEndBrowserSession = 42;

        [DllImport("wininet.dll", SetLastError = true)]
        private static extern bool InternetSetOption(IntPtr hInternet, int dwOption, IntPtr lpBuffer, int lpdwBufferLength);

        /// <summary>
        /// This is how advertized way to erase all sessions state.
        /// </summary>
        public AuthenticationBrowserViewModel (Uri analyticsServiceUri)
            {
            // End session
            InternetSetOption (IntPtr.Zero, InternetOptionEndBrowserSession, IntPtr.Zero, 0);

            // The InitOn calls come before the .Value assignments below, which use these property
            // objects.
            AnalyticsServiceUri = analyticsServiceUri;
            PropertyWithNotification.InitOn (()=>TargetUrl);
            PropertyWithNotification.InitOn (()=>ContentLoadingVisibility);
            PropertyWithNotification.InitOn (()=>ContentErrorVisibility);
            PropertyWithNotification.InitOn (()=>BrowserVisibility);

            
            // Create url from user input - add login directly to url
            var authorityPart = analyticsServiceUri.GetLeftPart (UriPartial.Authority).TrimEnd (new[] { '/' });
            var navigateUrl = String.Format (CultureInfo.InvariantCulture, "{0}/oauth2/authorize?client_id={1}&redirect_uri={2}&response_type=code&scope=offline%20upload%20profile", 
                authorityPart, 
                ClientId,
                RedirectUrl);

            TargetUrl.Value = new Uri (navigateUrl);

            // The view passes each browser event together with the WebBrowser that raised it,
            // because OnNavigated needs the control itself to reach its document.
            NavigatingEventCommand = new RelayCommand<Tuple<WebBrowser, NavigatingCancelEventArgs>> (OnNavigating);
            NavigatedEventCommand = new RelayCommand<Tuple<WebBrowser, NavigationEventArgs>> (OnNavigated);

            // Starts with only the loading panel shown; OnNavigated swaps in the browser once the
            // first page has loaded.
            ContentLoadingVisibility.Value = Visibility.Visible;
            BrowserVisibility.Value = Visibility.Collapsed;
            ContentErrorVisibility.Value = Visibility.Collapsed;

            // Stays false until an authorization code has been caught, after which later browser
            // events are ignored.
            DoneWithBrowser = false;
            }

        /// <summary>
        /// Runs after every completed navigation until a code has been caught, so script errors are
        /// silenced and the browser is shown again on each page the login flow loads.
        /// </summary>
        private void OnNavigated (Tuple<WebBrowser, NavigationEventArgs> obj)
            {
            // Once the code has been taken the loading panel must stay visible, so a late
            // navigation event must not bring the browser back.
            if (DoneWithBrowser)
                return;

            // This is how to suppress script errors of any sort
            var webBrowser = obj.Item1;
            if (webBrowser != null && webBrowser.Document != null)
                {
                // Casts the hosted document to a COM service-provider interface and asks it for
                // the browser object; when that object is returned, its Silent property is set to
                // true through late binding.
                IServiceProvider serviceProvider = (IServiceProvider) webBrowser.Document;
                var serviceId = SID_SWebBrowserApp;
                var interfaceId = IID_IWebBrowser2;
                var oleCmdTarget = serviceProvider.QueryService (ref serviceId, ref interfaceId);
                if (oleCmdTarget != null)
                    oleCmdTarget.GetType().InvokeMember ("Silent", System.Reflection.BindingFlags.SetProperty, null, oleCmdTarget, new object[] { true });
                }

            // Runs even when the document is null, so a page with no document still replaces the
            // loading panel with the browser.
            ContentLoadingVisibility.Value = Visibility.Collapsed;
            BrowserVisibility.Value = Visibility.Visible;
            }

        private void OnNavigating (Tuple<WebBrowser, NavigatingCancelEventArgs> obj)
            {
            // The code group stops at '/' or '&' and must reach the end of the address; the error
            // pattern instead accepts any text after error=.
            var rg = new Regex (string.Format (CultureInfo.InvariantCulture, "(?:^{0}/\\?code=)([^/&]+)(?:$)", RedirectUrl));
            var match = rg.Match (obj.Item2.Uri.AbsoluteUri);
            var rgError = new Regex (string.Format (CultureInfo.InvariantCulture, "(?:^{0}/\\?error=)(.+)(?:$)", RedirectUrl));
            var matchError = rgError.Match (obj.Item2.Uri.AbsoluteUri);

            if (!match.Success)
                {
                // An error reply clears both credential strings and closes the dialog, passing
                // true as the dialog result.
                if (matchError.Success)
                    {
                    AuthenticationUserName = "";
                    AuthenticationPassword = "";
                    ContentLoadingVisibility.Value = Visibility.Collapsed;
                    CloseDialog (true);
                    }

                return;
                }

            // Group 1 is the code alone; the non-capturing groups only anchor the prefix and the
            // end.
            var code = match.Groups [1].Value;

            obj.Item2.Cancel = true;

            DoneWithBrowser = true;

            ContentLoadingVisibility.Value = Visibility.Visible;
            BrowserVisibility.Value = Visibility.Collapsed;

            // Captures the dispatcher of the thread that handles this event, so that the
            // retriever's results are posted back to it.
            var dispatcher = Dispatcher.CurrentDispatcher;
            var connectionTokenRetriever = new ConnectionTokenRetriever (AnalyticsServiceUri, (Action action) =>
                {
                dispatcher.BeginInvoke (action);
                });

            // Form-encoded body for the token request; the code is copied exactly as it appeared
            // in the address.
            var fields = string.Format (CultureInfo.InvariantCulture, "code={0}&grant_type=authorization_code&client_id={1}&redirect_uri={2}", code, ClientId, RedirectUrl);

            connectionTokenRetriever.GetToken (fields,
                OnTokenReceived,
                OnServiceCallError);
            }

        /// <summary>
        /// Called on the captured dispatcher with the parsed token response.
        /// </summary>
        private void OnTokenReceived (JObject jObject)
            {
            // The whole token response JSON, not a password, is what AuthenticationPassword
            // exposes to the dialog's owner.
            AuthenticationPassword = jObject.ToString();

            // Only access_token is used here; it is sent as a Bearer value in an Authorization
            // header.
            var accessToken = jObject ["access_token"].ToString();
            ITokenHeader header = new TokenHeader ("", 
                    "Authorization", 
                    string.Format (CultureInfo.InvariantCulture, "Bearer {0}", accessToken), 
                    "");
            // The provider hands out this one header for every realm, so the profile request
            // carries the new token.
            ISecurityTokenProvider securityTokenProvider = new OneTokenProvider (header);
            var channel = new ServiceChannel (securityTokenProvider, AnalyticsServiceUri.GetLeftPart (UriPartial.Authority));
            var authorityPart = AnalyticsServiceUri.GetLeftPart (UriPartial.Authority).TrimEnd (new[] { '/' });
            var upLoadUrl = string.Format (CultureInfo.InvariantCulture, "{0}/api/profile", authorityPart);

            // Both the success and failure callbacks of the GET are posted back to this
            // dispatcher, so the view-model state is only changed there.
            var dispatcher = Dispatcher.CurrentDispatcher;
            Action action;
            channel.ExecAsyncGet (new Uri (upLoadUrl),
                (JObject o) =>
                                  {
                dispatcher.BeginInvoke (new Action (() => OnProfileReceived (o)));
                },
                (Exception e) =>
                {
                dispatcher.BeginInvoke (new Action (() => OnServiceCallError (e)));
                },
                out action);
            }

        /// <summary>
        /// Last step of a successful sign-in: the userName from the profile becomes
        /// AuthenticationUserName, and the dialog is closed with true.
        /// </summary>
        private void OnProfileReceived (JObject jObject)
        {
            AuthenticationUserName = jObject ["userName"].ToString();
            ContentLoadingVisibility.Value = Visibility.Collapsed;

            CloseDialog (true);
        }

        /// <summary>
        /// Used both for token failures and for profile failures; it shows the error panel and
        /// leaves the dialog open, with the browser still collapsed.
        /// </summary>
        private void OnServiceCallError (Exception exception)
            {
            ContentLoadingVisibility.Value = Visibility.Collapsed;
            ContentErrorVisibility.Value = Visibility.Visible;
            }

        /// <summary>
        /// Token provider fixed to one header; it returns that header for any realm and ignores
        /// reports of a suspect token.
        /// </summary>
        private class OneTokenProvider : ISecurityTokenProvider
            {
            private ITokenHeader Header { get; set; }

            public OneTokenProvider (ITokenHeader header)
                {
                Header = header;
                }

            public ITokenHeader GetServiceSecurityToken (string serviceRealm)
                {
                return Header;
                }

            public void TakeNoteOfSuspectedToken (string serviceRealm, ITokenHeader suspectedToken)
                {
                }
            }

        /// <summary>
        /// Bound by the view to the loading and error panels; only one of the three panels is meant
        /// to be visible at a time.
        /// </summary>
        public PropertyWithNotification<Visibility> ContentLoadingVisibility { get; set; }
        public PropertyWithNotification<Visibility> ContentErrorVisibility { get; set; }

        public PropertyWithNotification<Visibility> BrowserVisibility { get; set; }

        /// <summary>
        /// Set once in the constructor to the authorize address.
        /// </summary>
        public PropertyWithNotification<Uri> TargetUrl { get; set; }

        public ICommand NavigatingEventCommand { get; private set; }
        public ICommand NavigatedEventCommand { get; private set; }

        /// <summary>
        /// Public so that callers can tell whether an authorization code was received.
        /// </summary>
        public bool DoneWithBrowser { get; private set; }

        public Uri AnalyticsServiceUri { get; private set; }

        /// <summary>
        /// Empty after an error reply; the profile's userName after success.
        /// </summary>
        public string AuthenticationUserName { get; private set; }
        public string AuthenticationPassword { get; private set; }

        /// <summary>
        /// Plain value holder; here it is built with an empty Id and an empty RefreshToken.
        /// </summary>
        private class TokenHeader : ITokenHeader
        {
            public TokenHeader (string id, string headerName, string headerValue, string refreshToken)
                {
                Id = id;
                HeaderName = headerName;
                HeaderValue = headerValue;
                RefreshToken = refreshToken;
                }


            public string Id { get; private set; }
            public string HeaderName { get; private set; }
            public string HeaderValue { get; private set; }
            public string RefreshToken { get; private set; }
        }

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Copies the handler to a local first, so that an unsubscribe between the null check and
        /// the call cannot leave a null delegate.
        /// </summary>
        protected virtual void OnPropertyChanged (string propertyName)
            {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
                {
                var e = new PropertyChangedEventArgs (propertyName);
                handler (this, e);
                }
            }

        #endregion

        #region IDialogContentViewModel Members

        public event EventHandler<RequestCloseEventArgs> RequestClose;
        
        /// <summary>
        /// Raises RequestClose with the given result; with no subscriber nothing happens and the
        /// dialog stays open.
        /// </summary>
        protected virtual void CloseDialog(bool dialogResult)
            {
            var handler = RequestClose;
            if (handler != null)
                {
                var e = new RequestCloseEventArgs (dialogResult);
                handler (this, e);
                }
            }

        #endregion
        }
    }
