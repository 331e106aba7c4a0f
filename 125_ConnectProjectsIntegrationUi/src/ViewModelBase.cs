using System;
using System.Windows.Threading;

using ConnectProjectsIntegration.Ui.Utils;

namespace ConnectProjectsIntegration.Ui
    {
    /// <summary>
    /// An abstract base class for all ViewModels in the plug-in.
    /// </summary>
    internal abstract class ViewModelBase : NotifyPropertyChangedBase, IViewModel
        {
        #region Fields

        private Dispatcher m_uiDispatcher;

        #endregion //Fields

        #region Constructor

        /// <summary>
        /// Initializes a new instance of the <see cref="ViewModelBase"/> class.
        /// </summary>
        /// <param name="uiDispatcher">The UI dispatcher.</param>
        protected ViewModelBase (Dispatcher uiDispatcher)
            {
            if (uiDispatcher == null)
                {
                Utils.Logging.LogError (Utils.Logging.GetMyNameSpace (this), "Invalid parameter 'uiDispatcher' passed to function.");
                throw new ArgumentNullException ("uiDispatcher");
                }

            this.m_uiDispatcher = uiDispatcher;
            }

        #endregion //Constructor

        /// <summary>
        /// Begins the UI invoke.
        /// </summary>
        /// <param name="action">The action.</param>
        protected void BeginUiInvoke (Action action)
            {
            if (action == null)
                {
                Utils.Logging.LogError (Utils.Logging.GetMyNameSpace (this), "Invalid parameter 'action' passed to function.");
                throw new ArgumentNullException ("action");
                }

            if (this.m_uiDispatcher.CheckAccess ())
                action.Invoke ();
            else
                this.m_uiDispatcher.BeginInvoke (action);
            }

        /// <summary>
        /// UIs the invoke.
        /// </summary>
        /// <param name="action">The action.</param>
        protected void UiInvoke (Action action)
            {
            if (action == null)
                {
                Utils.Logging.LogError (Utils.Logging.GetMyNameSpace (this), "Invalid parameter 'action' passed to function.");
                throw new ArgumentNullException ("action");
                }

            this.m_uiDispatcher.Invoke (action);
            }

        #region OnError event

        /// <summary>
        /// The error occured in the ViewModel.
        /// </summary>
        public event EventHandler<ErrorEventArgs> OnError;

        /// <summary>
        /// Raises the error event.
        /// </summary>
        /// <param name="eventArgs">The <see cref="ErrorEventArgs"/> instance containing the event data.</param>
        protected void RaiseOnError (ErrorEventArgs eventArgs)
            {
            this.UiInvoke (() => this.RaiseOnErrorCore (eventArgs));
            }

        /// <summary>
        /// Asynchronously raises the error event.
        /// </summary>
        /// <param name="eventArgs">The <see cref="ErrorEventArgs"/> instance containing the event data.</param>
        protected void BeginRaiseOnError (ErrorEventArgs eventArgs)
            {
            this.BeginUiInvoke (() => this.RaiseOnErrorCore (eventArgs));
            }

        /// <summary>
        /// Raises the error event - the core method that is actually raising the event.
        /// </summary>
        /// <param name="eventArgs">The <see cref="ErrorEventArgs"/> instance containing the event data.</param>
        private void RaiseOnErrorCore (ErrorEventArgs eventArgs)
            {
            Utils.Logging.LogDebug (Utils.Logging.GetMyNameSpace (this),
                                    "Error event is being raised.\nError message: '{0}'.\nError details: '{1}'.\nException: '{2}'",
                                    (eventArgs == null || eventArgs.ErrorMessage == null) ? "<null>" : eventArgs.ErrorMessage,
                                    (eventArgs == null || eventArgs.ErrorDetails == null) ? "<null>" : eventArgs.ErrorDetails,
                                    (eventArgs == null || eventArgs.Exception == null) ? "<null>" : eventArgs.Exception.ToString ());

            Ui.Utils.EventHandlerRaiser.Raise (this.OnError, this, eventArgs);
            }

        #endregion //OnError event
        }
    }
