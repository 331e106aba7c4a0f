/*
 * Places workflow-entry objects under both their workflow and their workflow state in the current
 * hierarchy, and assigns their events to subscribers. A trigger capture requires both guids and
 * records the object twice, whatever the origin, before removing it when the origin is Delete. A
 * subscriber upgrade derives assignments from the task itself and then onto the workflow state's
 * dependants.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2 {

    using System;
    using DataLayer;
    using DataLayer.Connection;
    using DataLayer.Dao;
    using DataLayer.Dto;
    using DataLayer.Tables;
    using UploadClient;

    using Phase1;

    internal class WorkflowEntryEventProcessor : DmsPhaseTwoEventProcessorAbc {
        public WorkflowEntryEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer) : base(tableEntry, privateDataLayer) { }

        public override void ProcessTriggerCapture(IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {
            // If either guid cannot be resolved, a NullReferenceException is thrown before any
            // hierarchy write for that step. A missing workflow guid therefore leaves nothing
            // recorded, while a missing state guid leaves only the workflow entry written.
            var workflowGuid = GetWorkflowGuid(task.Object, uniqueContext);
            if (!workflowGuid.HasValue) { throw new NullReferenceException(); }

            CurrentHierarchyDao.RecordInCurrentHierarchy(connection, task.Object.ObjectId, HierarchyType.WorkflowDependants, workflowGuid.Value, task.DistRecordId);

            var workflowStateGuid = GetWorkflowStateGuid(task.Object, uniqueContext);
            if (!workflowStateGuid.HasValue) { throw new NullReferenceException(); }

            CurrentHierarchyDao.RecordInCurrentHierarchy(connection, task.Object.ObjectId, HierarchyType.WorkflowStateDependants, workflowStateGuid.Value, task.DistRecordId);

            // Deletes are still recorded under both hierarchies first. The removal by object id
            // then runs after those writes, so the recordings happen before the object leaves the
            // hierarchy.
            if (task.EventOrigin == RevisionRecordOrigin.Delete) {
                CurrentHierarchyDao.RemoveFromCurrentHierarchy(connection, task.Object.ObjectId);
            }
        }

        public override void ProcessSubscriptionChange(IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {
            // Subscription changes with other origins do nothing here.
            if (task.EventOrigin == RevisionRecordOrigin.SubscriberUpgrade) {
                EventAssignmentDao.DeriveFromSubscriptionChangeTask(connection, task.QueueEntryId);

                // The state guid is looked up only after the first derivation has already run, so
                // a missing guid throws with that assignment already made.
                var workflowStateGuid = GetWorkflowStateGuid(task.Object, uniqueContext);
                if (!workflowStateGuid.HasValue) { throw new NullReferenceException(); }

                EventAssignmentDao.DeriveFromSubscriptionChangeTaskOntoObject(connection, task.QueueEntryId, workflowStateGuid.Value, HierarchyType.WorkflowStateDependants);
            }
        }
    }
}
