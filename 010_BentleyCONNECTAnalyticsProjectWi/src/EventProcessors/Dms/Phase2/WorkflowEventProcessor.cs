/*
 * Tracks workflow objects in the current hierarchy during the second phase. Deletes remove the
 * object, and every other origin records it under WorkflowDependants with Guid.Empty and the
 * task's distribution record id.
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

    internal class WorkflowEventProcessor : DmsPhaseTwoEventProcessorAbc {
        public WorkflowEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer) : base(tableEntry, privateDataLayer) { }

        public override void ProcessTriggerCapture(IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {
            // Updates as well as inserts re-record the object, so its entry carries the latest
            // distribution record id.
            if (task.EventOrigin != RevisionRecordOrigin.Delete) {
                CurrentHierarchyDao.RecordInCurrentHierarchy(connection, task.Object.ObjectId, HierarchyType.WorkflowDependants, Guid.Empty, task.DistRecordId);
            } else {
                CurrentHierarchyDao.RemoveFromCurrentHierarchy(connection, task.Object.ObjectId);
            }
        }
    }
}
