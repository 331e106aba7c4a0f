/*
 * Handles issue order records for an eb project. The parent guid comes from the record's
 * project_id field. On trigger capture the order is linked under its eb project in
 * TrEbProjectIssues. Event assignments are then re-derived from the project's children in
 * TrEbProjects. For reconciliation events the link is removed after that derivation. A
 * subscription change repeats only the derivation step.
 */
using System;
using System.Diagnostics.Contracts;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals.Phase2
{
    internal class TrEbIssueOrderEventProcessor : TrPhaseTwoEventProcessorAbc
    {
        public TrEbIssueOrderEventProcessor (HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer, HierarchyType subscriptionHierarchy)
            : base (tableEntry, privateDataLayer, subscriptionHierarchy)
        {
        }

        public override void ProcessTriggerCapture (IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {
            var ebProjGuid = GetEbProjectGuid (task.Object, uniqueContext, "project_id");
            // The link is written before the derivation, so the order counts among the project's
            // linked children.
            CurrentHierarchyDao.RecordInCurrentHierarchy (connection, task.Object.ObjectId, HierarchyType.TrEbProjectIssues, ebProjGuid, task.DistRecordId);
            
            // Distribute the order records
            if (SubscriptionHierarchy == HierarchyType.Project)
            {
                EventAssignmentDao.DeriveFromCurrentHierachyOfChildren (connection, task.QueueEntryId, ebProjGuid, HierarchyType.TrEbProjects, HierarchyType.Project);
            }
            else
            {
                EventAssignmentDao.DeriveFromCurrentHierachyOfChildren (connection, task.QueueEntryId, ebProjGuid, HierarchyType.TrEbProjects, SubscriptionHierarchy, HierarchyType.Project);
            }

            // Removal comes after the derivation, so the derivation still runs while this order is
            // linked.
            if (task.EventOrigin == RevisionRecordOrigin.Reconciliation)
            {
                CurrentHierarchyDao.RemoveFromCurrentHierarchy (connection, task.Object.ObjectId);
            }
        }
        
        /// <summary>
        /// Unlike the other processors here, this override does not call the base
        /// ProcessSubscriptionChange.
        /// </summary>
        public override void ProcessSubscriptionChange (IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {
            var ebProjGuid = GetEbProjectGuid (task.Object, uniqueContext, "project_id");
            if (SubscriptionHierarchy == HierarchyType.Project)
            {
                EventAssignmentDao.DeriveFromCurrentHierachyOfChildren (connection, task.QueueEntryId, ebProjGuid, HierarchyType.TrEbProjects, HierarchyType.Project);
            }
            else
            {
                EventAssignmentDao.DeriveFromCurrentHierachyOfChildren (connection, task.QueueEntryId, ebProjGuid, HierarchyType.TrEbProjects, SubscriptionHierarchy, HierarchyType.Project);
            }
        }
    }
}
