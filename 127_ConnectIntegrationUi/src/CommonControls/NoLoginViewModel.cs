/*
 * Polls the CONNECTION client on a background task about once a second until it is running with an
 * active user session. When that happens, it hands OnLoginAvailable to BeginUiInvoke and stops.
 * The constructor starts the task, and Dispose cancels it and waits for it to end; the two share
 * only the cancellation source and task fields. A failure to create or query the client is logged,
 * reported through BeginRaiseOnError and ends the polling.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Threading;
using Bentley.Connect.Client.API.V1;
using ConnectIntegration.Ui.Resources;
using ConnectIntegration.Ui.Utils;

namespace ConnectIntegration.Ui.CommonControls
    {
    internal class NoLoginViewModel : ViewModelBase, IDisposable
        {
        private Task m_backgroundChecker;
        /// <summary>
        /// Set to null by Dispose; its null check makes a second Dispose call do nothing.
        /// </summary>
        private CancellationTokenSource m_backgroundCheckCanceler;

        // Constructor
        public NoLoginViewModel(Dispatcher dispatcher) : base(dispatcher)
            {
            // Start checker task
                {
                m_backgroundCheckCanceler = new CancellationTokenSource();
                CancellationToken cancellationToken = m_backgroundCheckCanceler.Token;
                // Because the token is also passed to Task.Run, a cancel issued before the task
                // starts keeps LoginCheck from running at all.
                m_backgroundChecker = System.Threading.Tasks.Task.Run(() => LoginCheck(cancellationToken), cancellationToken);
                }
            }

        // Stop the checker task and release its resources
        public void Dispose()
            {
            if (null != m_backgroundCheckCanceler)
                {
                // Cancel has to come first: it wakes the worker's one-second WaitOne and ends its
                // loop, and without it Wait would block until a login appears.
                m_backgroundCheckCanceler.Cancel();
                m_backgroundChecker.Wait();
                // Disposed only after Wait returns, because until then the worker still waits on
                // the token's WaitHandle.
                m_backgroundCheckCanceler.Dispose();
                m_backgroundChecker.Dispose();
                m_backgroundCheckCanceler = null;
                }
            }

        // OnLoginAvailable event
        public event EventHandler OnLoginAvailable;

        // Background checker worker function: check for availability of CONNECTION client and notify caller when ready
        private void LoginCheck(CancellationToken cancellationToken)
            {
            // Create CONNECTION client API
            ConnectClientAPI api = null;
                {
                try
                    {
                    api = new ConnectClientAPI();
                    }
                catch (Exception exception)
                    {
                    Logging.LogError(Logging.GetMyNameSpace(this, "LoginCheck"), "Failed to initialize CONNECTION client API.\nException: {0}", exception);
                    BeginRaiseOnError(ErrorEventArgs.Create(UiStrings.CI_UI_COMMON_NLVM_ERR_SIGNIN, UiStrings.CI_UI_COMMON_NLVM_ERR_SIGNIN_INITCLIENT, exception));
                    // Returning before the try/finally means the finally never sees a null api.
                    return;
                    }
                }

            try
                {
                do
                    {
                    // Check if user is signed in
                    try
                        {
                        // The session check runs only when the client is running.
                        if (api.IsRunning() && api.IsUserSessionActive())
                            {
                            // We're ready to go!
                            BeginUiInvoke(() => OnLoginAvailable.Raise(this, EventArgs.Empty));
                            return;
                            }
                        }
                    catch (Exception exception)
                        {
                        Logging.LogError(Logging.GetMyNameSpace(this, "LoginCheck"), "Failed to check CONNECTION client user session.\nException: {0}", exception);
                        BeginRaiseOnError(ErrorEventArgs.Create(UiStrings.CI_UI_COMMON_NLVM_ERR_SIGNIN, UiStrings.CI_UI_COMMON_NLVM_ERR_SIGNIN_CHECKCLIENT, exception));
                        return;
                        }

                    // Wait a second or stop if we are requested to do so
                    cancellationToken.WaitHandle.WaitOne(1000);

                    } while (!cancellationToken.IsCancellationRequested);
                }
            finally
                {
                // Runs on every exit path: a login is found, a query fails, or the task is
                // cancelled.
                api.Dispose();
                }
            }
        }
    }
