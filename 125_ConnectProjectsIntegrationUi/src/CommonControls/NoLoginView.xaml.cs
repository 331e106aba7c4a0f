/*
 * Polls the CONNECTION client API on a background task until the client is running with an active
 * user session, then raises OnLoginAvailable on the UI thread. If the client API cannot be
 * created, or a session check throws, the error is logged, reported through BeginRaiseOnError, and
 * polling stops. The constructor starts the task; Dispose cancels it, waits for it to finish, and
 * releases the task and token source. The client object is disposed whenever the polling loop
 * exits, whatever the exit path.
 */
using System;
using System.Windows.Threading;
using System.Threading;
using Bentley.Connect.Client.API.V1;
using ConnectProjectsIntegration.Ui.Resources;
using ConnectProjectsIntegration.Ui.Utils;
using System.Threading.Tasks;

namespace ConnectProjectsIntegration.Ui.CommonControls
{
    internal class NoLoginViewModel : ViewModelBase, IDisposable
    {
        private Task m_backgroundChecker = null;
        private CancellationTokenSource m_backgroundCheckCanceler = null;

        public NoLoginViewModel(Dispatcher dispatcher)
            : base(dispatcher)
        {
            m_backgroundCheckCanceler = new CancellationTokenSource();

            CancellationToken cancellationToken = m_backgroundCheckCanceler.Token;    // if we don't take local copy of this then it might be null by the time the task needs it!

            // If the token is cancelled before the task starts, Task.Run ends the task as Canceled
            // without ever calling LoginCheck.
            m_backgroundChecker = Task.Run(() => LoginCheck(cancellationToken), cancellationToken);
        }

        public void Dispose()
        {
            // The token source is set to null at the end, so a second Dispose call does nothing.
            if (null != m_backgroundCheckCanceler)
            {
                m_backgroundCheckCanceler.Cancel();

                // Wait blocks until LoginCheck returns, which happens soon after cancellation
                // because the loop's wait wakes on the token. An AggregateException is swallowed
                // only when the task ended Canceled (it never started); any other fault propagates
                // out of Dispose.
                try
                {
                    m_backgroundChecker.Wait();
                }
                catch (AggregateException) when (m_backgroundChecker.IsCanceled)
                {
                }
                m_backgroundCheckCanceler.Dispose();
                m_backgroundChecker.Dispose();

                m_backgroundCheckCanceler = null;
            }
        }

        public event EventHandler OnLoginAvailable;

        private void LoginCheck(CancellationToken cancellationToken)
        {
            ConnectClientAPI connectClientApi = null;

            try
            {
                connectClientApi = new ConnectClientAPI();
            }
            catch (Exception ex)
            {
                ConnectProjectsIntegration.Ui.Utils.Logging.LogError(ConnectProjectsIntegration.Ui.Utils.Logging.GetMyNameSpace(this, "LoginCheck"), "Failed to initialize CONNECTION client API.\nException: {0}", ex);

                BeginRaiseOnError(ErrorEventArgs.Create(UiStrings.CPI_UI_COMMON_NLVM_ERR_SIGNIN, UiStrings.CPI_UI_COMMON_NLVM_ERR_SIGNIN_INITCLIENT, ex));
                return;
            }

            try
            {
                do
                {
                    try
                    {
                        // Both checks must pass in the same iteration; a running client with no
                        // signed-in user keeps polling.
                        if (connectClientApi.IsRunning() && connectClientApi.IsUserSessionActive())
                        {
                            // The event is queued to the UI thread, and the return ends polling;
                            // the finally block still disposes the client.
                            BeginUiInvoke(() => ConnectProjectsIntegration.Ui.Utils.EventHandlerRaiser.Raise(OnLoginAvailable, this, System.EventArgs.Empty));
                            return;
                        }
                    }
                    catch (Exception ex)
                    {
                        ConnectProjectsIntegration.Ui.Utils.Logging.LogError(ConnectProjectsIntegration.Ui.Utils.Logging.GetMyNameSpace(this, "LoginCheck"), "Failed to check CONNECTION client user session.\nException: {0}", ex);

                        BeginRaiseOnError(ErrorEventArgs.Create(UiStrings.CPI_UI_COMMON_NLVM_ERR_SIGNIN, UiStrings.CPI_UI_COMMON_NLVM_ERR_SIGNIN_CHECKCLIENT, ex));
                        return;
                    }

                    // Acts as a one-second delay that ends early when cancellation is requested,
                    // so Dispose does not wait the full interval.
                    cancellationToken.WaitHandle.WaitOne(1000);
                }
                while (!cancellationToken.IsCancellationRequested);
            }
            finally
            {
                // The client is always non-null here, because a failed construction returns before
                // this try block is entered.
                connectClientApi.Dispose();
            }
        }
    }
}
