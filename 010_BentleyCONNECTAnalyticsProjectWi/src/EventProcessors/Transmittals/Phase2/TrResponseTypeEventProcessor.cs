/*
 * Phase-two handler for transmittal response types. Trigger captures are handled as primary-object
 * events parented by the package GUID from packages_id. Subscription changes run the base handling
 * before propagating the same queue task to the object's Project-hierarchy dependants.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals.Phase2
{
    internal class TrResponseTypeEventProcessor : TrPhaseTwoEventProcessorAbc
    {
        public TrResponseTypeEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer, HierarchyType subscriptionHierarchy)
                : base(tableEntry, privateDataLayer, subscriptionHierarchy)
        {
        }

        public override void ProcessTriggerCapture(IScopedConnection connection, DistributionTask task, System.Guid uniqueContext,
                EventProcessors.Phase1.ObjectTypeCache objectTypeCache)
        {
            // The package GUID is the parent key, as in the recipient handler.
            System.Guid pwPackageGuid = GetPackageGuid(task.Object, uniqueContext, "packages_id");
            HandleEventAsPrimaryObject(connection, task, this.SubscriptionHierarchy, HierarchyType.Project, pwPackageGuid);
        }

        public override void ProcessSubscriptionChange(IScopedConnection connection, DistributionTask task, System.Guid uniqueContext,
                EventProcessors.Phase1.ObjectTypeCache objectTypeCache)
        {
            // Propagation follows the base handling and reuses the current queue entry id, so
            // dependants receive the same change.
            base.ProcessSubscriptionChange(connection, task, uniqueContext, objectTypeCache);
            SubscriptionInheritanceDao.PropagateSubscriptionChangeTaskToDependants(
                    connection, task.QueueEntryId, HierarchyType.Project, task.Object.ObjectId);
        }
    }
}
