/*
 * Phase-two handler for transmittal responses. Trigger captures go through the shared
 * primary-object path keyed by the response type GUID from response_types_id. Subscription changes
 * run the base handling, then propagate the change to the object's Project-hierarchy dependants.
 */
using Bentley.Logging;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals.Phase2
{
    internal class TrResponseEventProcessor : TrPhaseTwoEventProcessorAbc
    {
        public TrResponseEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer, HierarchyType subscriptionHierarchy)
                : base(tableEntry, privateDataLayer, subscriptionHierarchy)
        {
        }

        public override void ProcessTriggerCapture(IScopedConnection connection, DistributionTask task, System.Guid uniqueContext,
                EventProcessors.Phase1.ObjectTypeCache objectTypeCache)
        {
            // response_types_id is the parent reference field, and its GUID becomes the parent
            // key.
            System.Guid pwResponseTypeGuid = GetResponseTypeGuid(task.Object, uniqueContext, "response_types_id");
            HandleEventAsPrimaryObject(connection, task, this.SubscriptionHierarchy, HierarchyType.Project, pwResponseTypeGuid);
        }

        public override void ProcessSubscriptionChange(IScopedConnection connection, DistributionTask task, System.Guid uniqueContext,
                EventProcessors.Phase1.ObjectTypeCache objectTypeCache)
        {
            // The object itself is handled first; then the same change task, identified by its
            // queue entry id, is propagated to dependants.
            base.ProcessSubscriptionChange(connection, task, uniqueContext, objectTypeCache);
            SubscriptionInheritanceDao.PropagateSubscriptionChangeTaskToDependants(
                    connection, task.QueueEntryId, HierarchyType.Project, task.Object.ObjectId);
        }
    }
}
