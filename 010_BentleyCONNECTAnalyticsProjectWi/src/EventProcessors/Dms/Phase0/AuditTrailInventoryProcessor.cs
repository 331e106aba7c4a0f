/*
 * Runs the object inventory for a table whose rows come from the audit trail, after making sure an
 * audit trail subscription exists. If no subscription is found, one is created or enabled using
 * the datasource GUID and then activated synchronously before any inventory work. Stored inventory
 * status for the object type can end the run early: a completed status does, and so does a status
 * with a recorded first last-ID when no last uploader is recorded. Otherwise the base inventory
 * runs once, and the table is then marked complete whatever the base reported.
 */
using System;
using System.Collections.Generic;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase0;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase0 {
    /// <summary>
    /// Brings down objects that originate in Audit Trail DB.
    /// </summary>
    internal class AuditTrailInventoryProcessor : ObjectInventoryProcessor {
        /// <summary>
        /// The same data layer instance that is passed to the base constructor; this property is
        /// the only one here with a public setter.
        /// </summary>
        public IPrivateDataLayer DataLayer { get; set; }

        public IRepositoryInfoDao RepositoryInfoDao { get; private set; }

        public ISubscriptionDao SubscriptionDao { get; private set; }

        public AuditTrailInventoryProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer) : base(tableEntry, privateDataLayer) {
            DataLayer = privateDataLayer;
            SubscriptionDao = privateDataLayer.SubscriptionDao;
            RepositoryInfoDao = privateDataLayer.RepositoryInfoDao;
        }

        public override void RunOnConnectionImpl(IScopedConnection connection, uint batchSize, Guid uniqueContext, IDictionary<string, ulong> objectTypeMap, out bool inventoryComplete) {
            // Look up the audit trail subscription
            var sub = SubscriptionDao.FindSubscription(connection, KnownFeatures.AuditTrailSubscription);
            // A subscription is created only when none is found, so repeated runs reuse the one
            // that already exists.
            if (sub == null) {
                // Create, enable, and activate the subscription.
                var datasourceGuid = SubscriptionDao.GetDatasourceGuid(connection);
                // The returned root subscription supplies the RowId that synchronous activation
                // needs.
                var rootSub = SubscriptionDao.EnsureEnabledSubscription(connection, KnownFeatures.AuditTrailSubscription, "AuditTrailSubscription", datasourceGuid);
                SubscriptionDao.ActivateSubscriptionSynchronously(connection, rootSub.RowId);
            }

            // Now there is an audit trail subscription.
            var objectTypeId = objectTypeMap[TableEntry.ObjectType];
            var status = ObjectInventoryStatusDao.GetObjectStatus(connection, objectTypeId);
            // A null status means no inventory progress has been stored yet for this object type,
            // so the run falls through to the base inventory.
            if (status != null && status.IsComplete) {
                inventoryComplete = true;
                return;
            }

            // A non-null first last-ID means an earlier run already stored progress; in that case
            // the run goes on only if a last uploader GUID is recorded.
            if (status != null && status.LastIds != null && !status.LastIds[0].IsNull) {
                string lastUploaderGuid = RepositoryInfoDao.GetLastUploader(connection);
                if (lastUploaderGuid == null) {
                    inventoryComplete = true;
                    return;
                }
            }
            // Whatever the base writes to inventoryComplete is overwritten right after, so one
            // pass ends the inventory for this table even if the base stopped partway.
            base.RunOnConnectionImpl(connection, batchSize, uniqueContext, objectTypeMap, out inventoryComplete);

            // We are done with this table forever
            inventoryComplete = true;
            return;
        }
    }
}
