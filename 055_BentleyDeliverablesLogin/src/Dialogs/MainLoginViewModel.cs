/*
 * Runs one browser sign-in and exposes its LoginResult and a bindable Status. LoginAsync gets the
 * shared loopback listener and prepares the login state. It opens the start URL, then waits for
 * the redirect and processes it with the same state. Each Status change raises PropertyChanged.
 */
using System;
using System.ComponentModel;
using System.Diagnostics;
using System.Threading.Tasks;
using IdentityModel.OidcClient;

namespace Bentley.Deliverables.Login.Dialogs
{
    /// <summary>
    /// Interactive sign-in: opens the authorization page in the user's browser, takes the redirect on the local
    /// listener (<see cref="LoopbackHttpListener"/>) and turns it into a <see cref="LoginResult"/>.
    /// </summary>
    public class MainLoginViewModel : INotifyPropertyChanged
    {
        private readonly OidcClient m_oidcClient;
        private string m_status = "Sign in in your browser...";

        public MainLoginViewModel(OidcClient oidcClient)
        {
            m_oidcClient = oidcClient;
        }

        public event PropertyChangedEventHandler PropertyChanged;

        public LoginResult LoginResult { get; private set; }

        public string Status
        {
            get { return m_status; }
            private set
            {
                m_status = value;
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(Status)));
            }
        }

        public async Task LoginAsync()
        {
            var listener = LoopbackHttpListener.GetOrCreate(OIDCLoginDetails.RedirectPort, OIDCLoginDetails.RedirectPath);
            var state = await m_oidcClient.PrepareLoginAsync().ConfigureAwait(false);
            // The wait is started before the browser opens, so a redirect that arrives quickly is
            // not missed.
            var nextRequest = listener.WaitForNextRequestAsync();
            Process.Start(new ProcessStartInfo(state.StartUrl) { UseShellExecute = true });

            var response = await nextRequest.ConfigureAwait(false);
            // A null response is treated as a timeout. The result then carries only that error
            // text.
            if (response == null)
            {
                LoginResult = new LoginResult("Sign-in timed out.");
                Status = LoginResult.Error;
                return;
            }

            // This source is registered on the response before processing and is completed with
            // the result. The listener's reply is awaited before Status changes.
            var processed = new TaskCompletionSource<LoginResult>();
            response.LoginResponseProcessedCallbacks.Add(processed);
            LoginResult = await m_oidcClient.ProcessResponseAsync(response.LoginResponseString, state).ConfigureAwait(false);
            processed.TrySetResult(LoginResult);
            await listener.WaitToRespond().ConfigureAwait(false);
            Status = LoginResult.IsError ? LoginResult.Error : "Signed in.";
        }
    }
}
