/*
 * Gives view models a checked UI dispatcher and two ways to run work on it: queued when called off
 * the UI thread, or blocking until the work is done. The error event is raised through these
 * helpers after the error's message, details and exception are logged at debug level, so error
 * handlers always run on the UI thread.
 */
using Bentley.ProjectWise.ConnectIntegration.Utils;
using Bentley.ProjectWise.Logging.Managed;
using System;
using System.Windows.Threading;

namespace Bentley.ProjectWise.ConnectIntegration
{
    /// <summary>
    /// Base implementation for an IViewModel.
    /// </summary>
    internal abstract class ViewModelBase : NotifyPropertyChangedBase, IViewModel
    {
        // +===============+===============+===============+===============+===============+=======
        #region Construction

        protected ViewModelBase(Dispatcher uiDispatcher)
        {
            // A null dispatcher is logged and rejected, so m_uiDispatcher is never null in the
            // other members.
            if (uiDispatcher == null)
            {
                Log.Error<ViewModelBase>(@"pwise.aawindms.ConnectIntegration.Ui", this, @"Invalid parameter 'uiDispatcher' passed to function.");
                throw new ArgumentNullException(@"uiDispatcher");
            }
            m_uiDispatcher = uiDispatcher;
        }
        #endregion
        // +===============+===============+===============+===============+===============+=======

        // +===============+===============+===============+===============+===============+=======
        #region Protected

        protected void BeginUiInvoke(Action action)
        {
            if (action == null)
            {
                Log.Error<ViewModelBase>(@"pwise.aawindms.ConnectIntegration.Ui", this, @"Invalid parameter 'action' passed to function.");
                throw new ArgumentNullException(@"action");
            }

            // On the UI thread the action runs immediately and has finished when this method
            // returns. From another thread it is queued and the method returns at once.
            if (m_uiDispatcher.CheckAccess())
                action();
            else
                m_uiDispatcher.BeginInvoke(action);
        }

        protected void UiInvoke(Action action)
        {
            if (action == null)
            {
                Log.Error<ViewModelBase>(@"pwise.aawindms.ConnectIntegration.Ui", this, @"Invalid parameter 'action' passed to function.");
                throw new ArgumentNullException(@"action");
            }
            // Dispatcher.Invoke blocks the calling thread until the UI thread has run the action,
            // and it runs the action inline when already on the UI thread.
            m_uiDispatcher.Invoke(action);
        }
        #endregion
        // +===============+===============+===============+===============+===============+=======

        // +===============+===============+===============+===============+===============+=======
        #region Events

        /// <summary>
        /// Raised when an error occures.
        /// </summary>
        public event System.EventHandler<ErrorEventArgs> OnError;
        protected void RaiseOnError(ErrorEventArgs eventArgs)
        {
            UiInvoke(() => RaiseOnErrorCore(eventArgs));
        }
        protected void BeginRaiseOnError(ErrorEventArgs eventArgs)
        {
            BeginUiInvoke(() => RaiseOnErrorCore(eventArgs));
        }

        private void RaiseOnErrorCore(ErrorEventArgs eventArgs)
        {
            // Each part is null-checked, so a null eventArgs or a missing detail is logged as
            // <null> instead of throwing.
            Log.Debug(@"pwise.aawindms.ConnectIntegration.Ui", this, $"Error event is being raised.\nError message: '{eventArgs?.ErrorMessage ?? "<null>"}'.\nError details: '{eventArgs?.ErrorDetails ?? "<null>"}'.\nException: '{eventArgs?.Exception?.ToString() ?? "<null>"}'");
            EventHandlerRaiser.Raise(OnError, this, eventArgs);
        }
        #endregion
        // +===============+===============+===============+===============+===============+=======

        // +===============+===============+===============+===============+===============+=======
        #region Private Data

        private Dispatcher m_uiDispatcher;
        #endregion
    }
}
