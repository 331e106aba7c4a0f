/*
 * Runs data-loading work on thread-pool threads while keeping a bindable busy flag,
 * DataLoadInProgress, true for as long as at least one load is still running. Each load queues a
 * counter increment to the UI dispatcher before its work and a decrement after it, so the counter
 * and the flag are only changed on the UI thread. It also offers a connection-lost event that
 * derived classes raise either blocking until handlers finish or queued on the UI thread.
 */
using System;
using System.Threading.Tasks;
using System.Windows.Threading;

namespace Bentley.ProjectWise.ConnectIntegration
{
    /// <summary>
    /// Base class of all view models that load data.
    /// </summary>
    internal abstract class DataLoadingViewModelBase : ViewModelBase
    {
        // +===============+===============+===============+===============+===============+=======
        #region Construction

        /// <summary>
        /// Called by derived classes only.
        /// </summary>
        protected DataLoadingViewModelBase(Dispatcher dispatcher) : base(dispatcher)
        {
        }

        #endregion
        // +===============+===============+===============+===============+===============+=======

        // +===============+===============+===============+===============+===============+=======
        #region DataLoadAsync

        /// <summary>
        /// Executes a data-loading action asynchronously on a thread-pool thread.
        /// </summary>
        /// <param name="loadAction"></param>
        protected void BeginDataLoad(Action loadAction)
        {
            // The returned task is discarded, so the caller returns at once and does not see when
            // or how the load ends.
            _ = Task.Run(
                () =>
                {
                    // This runs on a pool thread, so BeginUiInvoke queues the increment rather
                    // than running it, and the dispatcher runs it before the decrement queued
                    // later at the same priority.
                    BeginUiInvoke(
                        () =>
                        {
                            m_loadCounter++;
                            DataLoadInProgress = true;
                        });
                    try
                    {
                        loadAction();
                    }
                    finally
                    {
                        // Placed in finally so the decrement is queued even when loadAction
                        // throws, keeping every increment paired with a decrement.
                        BeginUiInvoke(
                        () =>
                        {
                            m_loadCounter--;
                            // With overlapping loads, two starts take the counter from 0 to 1 to
                            // 2. The first finish makes it 1 and the flag stays true, and the
                            // second makes it 0 and clears the flag.
                            DataLoadInProgress = 0 < m_loadCounter;
                        });
                    }
                });
        }
        #endregion
        // +===============+===============+===============+===============+===============+=======

        // +===============+===============+===============+===============+===============+=======
        #region Properties

        /// <summary>
        /// Gets whether a data load is in progress.
        /// </summary>
        public bool DataLoadInProgress
        {
            get { return m_dataLoadInProgess; }
            protected set { SetPropertyAndNotify(ref m_dataLoadInProgess, value); }
        }
        #endregion
        // +===============+===============+===============+===============+===============+=======

        // +===============+===============+===============+===============+===============+=======
        #region Events

        /// <summary>
        /// A synchrnously-invoked event signalling that the connection to the underlying 
        /// datasource was lost.
        /// </summary>
        public event EventHandler OnConnectionLost;
        /// <summary>
        /// UiInvoke blocks the raising thread until the handlers have run on the UI thread.
        /// </summary>
        protected void RaiseOnConnectionLost(EventArgs eventArgs)
        {
            UiInvoke(
                () => Bentley.ProjectWise.ConnectIntegration.Utils.EventHandlerRaiser.Raise(OnConnectionLost, this, eventArgs));
        }
        /// <summary>
        /// Off the UI thread this only queues the raise, so the caller goes on before the handlers
        /// run. On the UI thread it raises inline.
        /// </summary>
        protected void BeginRaiseOnConnectionLost(EventArgs eventArgs)
        {
            BeginUiInvoke(
                () => Bentley.ProjectWise.ConnectIntegration.Utils.EventHandlerRaiser.Raise(OnConnectionLost, this, eventArgs));
        }
        #endregion
        // +===============+===============+===============+===============+===============+=======

        // +===============+===============+===============+===============+===============+=======
        #region Private Data

        private bool m_dataLoadInProgess;
        /// <summary>
        /// Only read and written inside dispatcher callbacks, which is why it needs no locking.
        /// </summary>
        private int m_loadCounter = 0;
        #endregion
    }
}
