// Stand-in for the maker's sign-in control library (Bentley.STS.Client.WPF): the view model behind a sign-in
// browser control. A sign-in service is not rebuilt: loading sends the browser to the IMS root that the options
// name (no root -> ErrorOccured); a page holding the desktop hand-off address "sso://wsfed_desktop/<token>" ends
// the sign-in with that token (TokenReceived). No token is made here.
using System;
using System.Windows;
using System.Windows.Input;

namespace Bentley.STS.Client.WPF
{
    public class SSOOptions
    {
        public string Root { get; set; }
        public string MetadataEndpoint { get; set; }
        public bool AutoDetectOrganization { get; set; }
        public string SigningInStatus { get; set; }
        public string SignInCompleteStatus { get; set; }
        public string ErrorConnectButton { get; set; }
        public string ErrorText { get; set; }
        public string ErrorTitle { get; set; }
        public string ProductId { get; set; }
        public string BrandingType { get; set; }
    }

    public class AuthenticationEventArgs : EventArgs
    {
        public AuthenticationEventArgs(string token)
        {
            Token = token;
        }

        public string Token { get; private set; }
    }

    public class MessageEventArgs : EventArgs
    {
        public MessageEventArgs(string message)
        {
            Message = message;
        }

        public string Message { get; private set; }
    }
}

namespace Bentley.STS.Client.WPF.ViewModels
{
    public class SingleSignOnControlViewModel
    {
        const string DesktopHandOff = "sso://wsfed_desktop/";

        public SingleSignOnControlViewModel()
        {
            SingledSignOnControlLoadedCommand = new LoadedCommand(this);
        }

        public event EventHandler<AuthenticationEventArgs> TokenReceived;
        public event EventHandler<Exception> ErrorOccured;
        public event EventHandler<Visibility> BrowserVisibilityStateChanged;
        public event EventHandler<MessageEventArgs> LogMessage;
        public event Action<string> UrlEvent;

        public ICommand SingledSignOnControlLoadedCommand { get; private set; }

        public void DetectTokenPresentString(string html)
        {
            int start = html == null ? -1 : html.IndexOf(DesktopHandOff, StringComparison.Ordinal);
            if (start < 0)
                return;
            start += DesktopHandOff.Length;
            int end = html.IndexOfAny(new[] { '"', '\'', '<', ' ' }, start);
            string token = end < 0 ? html.Substring(start) : html.Substring(start, end - start);
            BrowserVisibilityStateChanged?.Invoke(this, Visibility.Collapsed);
            TokenReceived?.Invoke(this, new AuthenticationEventArgs(token));
        }

        void Load(SSOOptions options)
        {
            if (options == null || string.IsNullOrEmpty(options.Root))
            {
                ErrorOccured?.Invoke(this, new ArgumentException("No IMS root is set"));
                return;
            }
            LogMessage?.Invoke(this, new MessageEventArgs("Signing in at " + options.Root));
            BrowserVisibilityStateChanged?.Invoke(this, Visibility.Visible);
            UrlEvent?.Invoke(options.Root);
        }

        class LoadedCommand : ICommand
        {
            readonly SingleSignOnControlViewModel m_owner;

            public LoadedCommand(SingleSignOnControlViewModel owner)
            {
                m_owner = owner;
            }

            public event EventHandler CanExecuteChanged { add { } remove { } }

            public bool CanExecute(object parameter) { return true; }

            public void Execute(object parameter) { m_owner.Load(parameter as SSOOptions); }
        }
    }
}
