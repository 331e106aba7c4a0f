/*
 * Polls in the background until the CONNECTION client is running with an active user session, then
 * raises OnLoginAvailable on the UI thread. The constructor starts the polling task at once.
 * Dispose cancels it and waits for it to finish before releasing it. Failures creating or querying
 * the client API are logged, reported through the base class's error event, and end polling.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Threading;
using Bentley.Connect.Client.API.V1;
using Bentley.ProjectWise.ConnectIntegration.Utils;

namespace Bentley.ProjectWise.ConnectIntegration.CommonControls
{
    internal class NoLoginViewModel : ViewModelBase, IDisposable
    {
        public NoLoginViewModel(Dispatcher dispatcher) : base(dispatcher)
        {
            m_backgroundCheckCanceler = new CancellationTokenSource();
            System.Threading.CancellationToken cancellationToken = m_backgroundCheckCanceler.Token;
            // The lambda uses the local token rather than the field, which Dispose later sets to
            // null.
            m_backgroundChecker = Task.Run(() => LoginCheck(cancellationToken), cancellationToken);
        }

        public void Dispose()
        {
            if (null != m_backgroundCheckCanceler)
            {
                m_backgroundCheckCanceler.Cancel();
                try
                {
                    m_backgroundChecker.Wait();
                }
                catch (AggregateException) when (m_backgroundChecker.IsCanceled)
                {
                }
                m_backgroundCheckCanceler.Dispose();
                m_backgroundChecker.Dispose();
                // Nulling the field makes a second Dispose call do nothing.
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
            catch (Exception e)
            {
                Bentley.ProjectWise.Logging.Managed.Log.Error(LogCategory, this, $"Failed to initialize CONNECTION client API.\nException: {e}");
                BeginRaiseOnError(ErrorEventArgs.Create(Resources.UiStrings.COMMON_NLVM_ERR_SIGNIN, Resources.UiStrings.COMMON_NLVM_ERR_SIGNIN_INITCLIENT, e));
                return;
            }
            try
            {
                while (true)
                {
                    try
                    {
                        if (connectClientApi.IsRunning() && connectClientApi.IsUserSessionActive())
                        {
                            // The loop breaks right after this call, so the event is raised at
                            // most once per instance.
                            BeginUiInvoke(() => { EventHandlerRaiser.Raise(OnLoginAvailable, this, EventArgs.Empty); });
                            break;
                        }
                    }
                    catch (Exception e)
                    {
                        Bentley.ProjectWise.Logging.Managed.Log.Error(LogCategory, this, $"Failed to check CONNECTION client user session.\nException: {e}");
                        BeginRaiseOnError(ErrorEventArgs.Create(Resources.UiStrings.COMMON_NLVM_ERR_SIGNIN, Resources.UiStrings.COMMON_NLVM_ERR_SIGNIN_CHECKCLIENT, e));
                        break;
                    }
                    // Waiting on the handle rather than sleeping lets Cancel wake the loop at once
                    // instead of after up to one second.
                    cancellationToken.WaitHandle.WaitOne(1000);
                    if (cancellationToken.IsCancellationRequested)
                    {
                        break;
                    }
                }
            }
            finally
            {
                // Runs on success, on error and on cancellation.
                connectClientApi.Dispose();
            }
        }

        private const string LogCategory = "pwise.aawindms.ConnectIntegration.Ui";

        private Task m_backgroundChecker;
        private CancellationTokenSource m_backgroundCheckCanceler;
    }
}
