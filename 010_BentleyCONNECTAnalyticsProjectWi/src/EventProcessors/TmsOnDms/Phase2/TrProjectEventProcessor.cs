/*
 * Keeps the hierarchy links for a project object and spreads subscription changes from it. On
 * trigger capture it always links the object to its eb project, using a guid taken from the
 * object's URI. For events that come from distribution, it then only re-links the object to its
 * ProjectWise project, and enqueues subscription-change tasks when that link is new or changed.
 * For all other origins it handles the event as a primary object, introducing the object to donor
 * subscriptions between the begin and end calls. On a subscription change it introduces the object
 * to donor subscriptions, queues a referenced-object task for issues once per resulting
 * assignment, and passes the change on to dependants.
 */
using System;
using System.Diagnostics.Contracts;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals.Phase2;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.TmsOnDms.Phase2
{
    internal class TrProjectEventProcessor : TrPhaseTwoEventProcessorAbc
    {
        public TrProjectEventProcessor (HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer, HierarchyType subscriptionHierarchy)
            : base (tableEntry, privateDataLayer, subscriptionHierarchy)
        {
        }

        public override void ProcessTriggerCapture (IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {
            // The TrEbProjects link is written before any branch, so both distribution and
            // primary-object handling see the same eb project parent.
            var ebProjGuid = GetEbProjectGuidFromUri (task.Object, uniqueContext);
            CurrentHierarchyDao.RecordInCurrentHierarchy (connection, task.Object.ObjectId, HierarchyType.TrEbProjects, ebProjGuid, task.DistRecordId);
            
            var pwProjGuid = GetPwProjectGuid (task.Object, uniqueContext);
            if (task.EventOrigin == RevisionRecordOrigin.Distribution)
            {
                // For distribution events only the Project parent is re-linked; no primary-object
                // handling runs.
                var updateResult = CurrentHierarchyDao.RecordInCurrentHierarchy (connection, task.Object.ObjectId, HierarchyType.Project, pwProjGuid, task.DistRecordId);
                
                // An unchanged link enqueues nothing. On a fresh insert PreviousValue is null, so
                // Guid.Empty is passed as the old parent.
                if (updateResult.WasUpdated || updateResult.WasInserted)
                {
                    SubscriptionInheritanceDao.EnqueueSubscriptionChangeTasksFromParentChange (connection, task.QueueEntryId, HierarchyType.TrEbProjects, HierarchyType.Project, updateResult.PreviousValue ?? Guid.Empty, pwProjGuid);
                }
            }
            else
            {
                // Begin, the shared-object update and End run in this order, so the donor
                // introduction happens inside the primary-object handling.
                HandleEventAsPrimaryObjectBegin (connection, task, HierarchyType.ProjectSpace, HierarchyType.Project, pwProjGuid);
                UpdateSharedObjects (connection, task, ebProjGuid);
                HandleEventAsPrimaryObjectEnd (connection, task);
            }
        }
        
        private void UpdateSharedObjects (IScopedConnection connection, DistributionTask task, Guid ebProjGuid)
        {
            // Uses ProjectSpace and Project as the two subscription levels, while
            // ProcessSubscriptionChange uses the configured SubscriptionHierarchy instead.
            EventAssignmentDao.IntroduceReferencedObjectToDonorSubscriptions (connection, task.QueueEntryId, HierarchyType.ProjectSpace, HierarchyType.Project, task.Object.ObjectId, HierarchyType.TrEbProjects, ebProjGuid);
        }

        public override void ProcessSubscriptionChange (IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {
            // The base handling runs first, and the steps below only add eb project and issue work
            // on top of it.
            base.ProcessSubscriptionChange (connection, task, uniqueContext, objectTypeCache);
            
            // The project guid for tr project entries must be the same as for ts project entries
            var ebProjGuid = GetEbProjectGuidFromUri (task.Object, uniqueContext);
            System.Collections.Generic.List<EventAssignmentDaoEntry> assignIssueDistributions;
            // When subscriptions are kept at Project level, only that one level is passed.
            // Otherwise the configured level is passed along with Project.
            if (SubscriptionHierarchy == HierarchyType.Project)
            {
                assignIssueDistributions = EventAssignmentDao.IntroduceReferencedObjectToDonorSubscriptions(connection, task.QueueEntryId, HierarchyType.Project, task.Object.ObjectId, HierarchyType.TrEbProjects, ebProjGuid);
            }
            else
            {
                assignIssueDistributions = EventAssignmentDao.IntroduceReferencedObjectToDonorSubscriptions(connection, task.QueueEntryId, SubscriptionHierarchy, HierarchyType.Project, task.Object.ObjectId, HierarchyType.TrEbProjects, ebProjGuid);
            }
            
            // Update the FolderStructure for the issues
            foreach (var entry in assignIssueDistributions)
            {
                // Enqueues one task per returned assignment, keyed by that entry's SubscriptionId,
                // so an empty list enqueues nothing here.
                SubscriptionInheritanceDao.EnqueueGetReferencedTaskToDependants (connection, task.QueueEntryId, HierarchyType.TrEbProjectIssues, ebProjGuid, entry.SubscriptionId);
            }
            
            // Propagate message subscription change from source project to ts project
            SubscriptionInheritanceDao.PropagateSubscriptionChangeTaskToDependants (connection, task.QueueEntryId, HierarchyType.Project, task.Object.ObjectId);
        }
    }
}
