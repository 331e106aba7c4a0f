using System;
using System.Threading.Tasks;
using System.Windows.Threading;

namespace ConnectProjectsIntegration.Ui
    {
    /// <summary>
    /// An abstract base class for all the ViewModels which load data from the server.
    /// </summary>
    internal abstract class DataLoadingViewModelBase : ViewModelBase
        {
        private bool m_dataLoadInProgess;

        /// <summary>
        /// Initializes a new instance of the <see cref="DataLoadingViewModelBase"/> class.
        /// </summary>
        /// <param name="dispatcher">The Application's UI Dispatcher.</param>
        protected DataLoadingViewModelBase (Dispatcher dispatcher)
            : base (dispatcher)
            {
            }

        #region DataLoadInProgress property

        /// <summary>
        /// Gets or sets a value indicating whether current data loading is in progress.
        /// </summary>
        /// <value>
        ///   <c>true</c> if current data loading is in progress; otherwise, <c>false</c>.
        /// </value>
        public bool DataLoadInProgress
            {
            get { return this.m_dataLoadInProgess; }
            protected set { this.SetPropertyAndNotify (ref this.m_dataLoadInProgess, value, "DataLoadInProgress"); }
            }

        #endregion //DataLoadInProgress property

        /// <summary>
        /// Queues the data loading.
        /// </summary>
        /// <param name="loadAction">The load action.</param>
        protected void QueueDataLoad (Action loadAction)
            {
            Task.Run (
                () =>
                    {
                    Action finishedLoadingDataAction = null;

                    this.BeginUiInvoke (() => this.DataLoadInProgress = true);
                    try
                        {
                        loadAction ();
                        }
                    finally
                        {
                        if (finishedLoadingDataAction == null)
                            finishedLoadingDataAction = () => this.DataLoadInProgress = false;

                        this.BeginUiInvoke (finishedLoadingDataAction);
                        }
                    });
            }

        #region OnConnectionLost event

        /// <summary>
        /// There was a problem with the CONNECT client, e.g. it is probably closed.
        /// </summary>
        public event EventHandler OnConnectionLost;

        /// <summary>
        /// Raises the on connection lost event.
        /// </summary>
        /// <param name="eventArgs">The <see cref="EventArgs"/> instance containing the event data.</param>
        protected void RaiseOnConnectionLost (EventArgs eventArgs)
            {
            this.UiInvoke (() => Utils.EventHandlerRaiser.Raise (this.OnConnectionLost, this, eventArgs));
            }

        /// <summary>
        /// Asynchronously raises the on connection lost event.
        /// </summary>
        /// <param name="eventArgs">The <see cref="EventArgs"/> instance containing the event data.</param>
        protected void BeginRaiseOnConnectionLost (EventArgs eventArgs)
            {
            this.BeginUiInvoke (() => Utils.EventHandlerRaiser.Raise (this.OnConnectionLost, this, eventArgs));
            }

        #endregion //OnConnectionLost event
        }
    }
