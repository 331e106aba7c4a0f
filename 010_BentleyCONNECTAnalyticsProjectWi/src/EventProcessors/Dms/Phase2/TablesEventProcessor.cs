/*
 * Keeps the current hierarchy up to date for table objects and assigns their events during the
 * second processing phase. On a trigger capture, a deleted object is removed from the current
 * hierarchy. Any other origin records it under TabColumns, and an insert also derives event
 * assignments from the hierarchy of the object's environment-tab children. On a subscription
 * change, only a subscriber upgrade does work: it derives assignments onto the object and its
 * children.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2 {

    using System;
    using DataLayer.Connection;
    using DataLayer.Dao;
    using DataLayer.Dto;
    using DataLayer.Tables;
    using UploadClient;

    using Phase1;

    internal class TablesEventProcessor : DmsPhaseTwoEventProcessorAbc {
        public TablesEventProcessor(HookedTableEntry tableEntry, DataLayer.IPrivateDataLayer privateDataLayer) : base(tableEntry, privateDataLayer) { }

        public override void ProcessTriggerCapture(IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {

            // Every origin except Delete, including Insert and updates, takes this branch and
            // re-records the object with the current distribution record id.
            if (task.EventOrigin != RevisionRecordOrigin.Delete) {
                // Guid.Empty goes in the slot that WorkflowEntryEventProcessor fills with a
                // related workflow guid.
                CurrentHierarchyDao.RecordInCurrentHierarchy(connection, task.Object.ObjectId, HierarchyType.TabColumns, Guid.Empty, task.DistRecordId);

                if (task.EventOrigin == RevisionRecordOrigin.Insert) {
                    // Only a fresh insert looks up its EnvironmentTabs children. An object with no
                    // such children adds no assignments, because the loop body never runs.
                    var hierarchies = CurrentHierarchyDao.SelectChildren(connection, task.Object.ObjectId, HierarchyType.EnvironmentTabs);

                    foreach (var hier in hierarchies) {
                        var childGuid = hier.ChildGuid;
                        // Each child is handled separately, so the queue entry can receive
                        // assignments derived from several children's ProjectEnvironments,
                        // ProjectSpace and Project hierarchies.
                        EventAssignmentDao.DeriveFromCurrentHierachyOfChildren(connection, task.QueueEntryId, childGuid,
                            HierarchyType.ProjectEnvironments,
                            HierarchyType.ProjectSpace,
                            HierarchyType.Project);
                    }
                }
            } else {
                CurrentHierarchyDao.RemoveFromCurrentHierarchy(connection, task.Object.ObjectId);
            }
        }

        public override void ProcessSubscriptionChange(IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {
            // Subscription changes with any other origin are ignored by this processor.
            if (task.EventOrigin == RevisionRecordOrigin.SubscriberUpgrade) {
                EventAssignmentDao.DeriveFromSubscriptionChangeTaskOntoSelfAndChildren(connection, task.QueueEntryId, task.Object.ObjectId, HierarchyType.TabColumns);
            }
        }
    }
}
