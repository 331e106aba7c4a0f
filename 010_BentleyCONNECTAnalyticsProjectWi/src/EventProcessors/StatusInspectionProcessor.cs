/*
 * Keeps each subscription's enabled state and name in line with the project service status. It
 * loads the subscriptions due for maintenance, asks the status provider about each one by database
 * name and subscription id, and disables, enables or renames it. The static RunOnConnection builds
 * an instance and calls Run. Run wraps Execute in InvokeLoggingErrors and takes outOfJobForNow
 * from the value that call returns.
 */
#region Imports

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.UploadPluginCommon;
using System.Transactions;

#endregion

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors
{
    internal class StatusInspectionProcessor
    {
        #region Constructors

        private IPrivateDataLayer DataLayer
        {
            get;
            set;
        }

        private IScopedConnection Connection
        {
            get;
            set;
        }

        private IProjectServiceStatusProvider StatusProvider
        {
            get;
            set;
        }

        /// <summary>
        /// The constructor is protected, so in the shown code instances come only from the static
        /// RunOnConnection.
        /// </summary>
        protected StatusInspectionProcessor(IPrivateDataLayer dataLayer, IScopedConnection connection, IProjectServiceStatusProvider statusProvider)
        {
            this.DataLayer = dataLayer;
            this.Connection = connection;
            this.StatusProvider = statusProvider;
        }

        //ASSUMPTION: no commitment on the transaction is made by this method
        public static void RunOnConnection(IPrivateDataLayer dataLayer, IScopedConnection connection, IProjectServiceStatusProvider statusProvider, out bool outOfJobForNow)
        {
            var statusInspectionProcessor = new StatusInspectionProcessor(dataLayer, connection, statusProvider);
            statusInspectionProcessor.Run(out outOfJobForNow);
        }

        #endregion

        #region Public Members

        public void Run(out bool outOfJobForNow)
        {
            outOfJobForNow = this.InvokeLoggingErrors(this.Connection, System.Reflection.MethodBase.GetCurrentMethod(), () =>
            {
                bool ojfn;
                Execute(Connection, out ojfn);
                return ojfn;
            });
        }

        /// <summary>
        /// Execute uses its connection parameter, not the Connection property; Run passes the
        /// property in.
        /// </summary>
        public void Execute(IScopedConnection connection, out bool outOfJobForNow)
        {
            //inspect all disabled and enabled spaces to toggle their state on time to time
            var subsForMaintenance = DataLayer.SubscriptionDao.GetSubscriptionsForMaintenance(connection);
            // No subscriptions due means nothing to do until the next tick.
            if (subsForMaintenance.Count == 0)
            {
                outOfJobForNow = true;
                return;
            }
            // The flag is false as soon as any subscription is inspected, even if none of them
            // ends up changed.
            outOfJobForNow = false;

            foreach (var subscription in subsForMaintenance)
            {
                var status = StatusProvider.GetStatus(connection.GetDbName(), subscription.SubscriptionId.ToString());
                // Enabled with no status leads to a disable, and disabled with no status is left
                // alone.
                if (status == null && subscription.IsEnabled)
                {
                    //no space and the subscription shows enabled -> subscription to be disabled
                    DataLayer.SubscriptionDao.DisableSubscription(connection, subscription.RowId);
                }
                else if (status != null)
                {
                    //space and the subscription shows some status
                    if (!subscription.IsEnabled || status.SpaceId != subscription.Name)
                    {
                        //space name changes are also handed here
                        DataLayer.SubscriptionDao.EnableSubscription(connection, subscription.RowId, status.SpaceId);
                    }
                }
            }
        }
        #endregion
    }
}
