/*
 * Places a project record in the hierarchies and keeps referencing subscriptions in step. On
 * trigger capture, it derives the ProjectWise project guid and its owner guid; Created or Replaced
 * events first hook the owner onto the project and file the project under the owner. Every event
 * then passes through the Begin/End primary-object pair. Between them, the project is filed in
 * TrEbProjects under the guid from its URI and introduced to donor subscriptions. On a
 * subscription change, the base handling runs, then UpdateReferences.
 */
using System;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals;
using Bentley.Logging;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals.Phase2
{
    internal class TrProjectEventProcessor : TrPhaseTwoEventProcessorAbc
    {
        /// <summary>
        /// The subscription hierarchy is fixed to Project here rather than passed in.
        /// </summary>
        public TrProjectEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer) 
            : base(tableEntry, privateDataLayer, HierarchyType.Project)
        { }

        public override void ProcessTriggerCapture(IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {
            Guid pwProjectGuid = GetPwProjectGuid(task.Object, uniqueContext);

            Guid projectOwnerGuid = GetProjectOwnerGuid(pwProjectGuid, uniqueContext);

            // Modified and Deleted events skip the hook and the Project record, so only creation
            // or replacement sets the owner link.
            if (task.EventOrigin == RevisionRecordOrigin.Created || task.EventOrigin == RevisionRecordOrigin.Replaced)
            {
                TrProjectOwnerEventProcessor.HookOnProject(connection, DataLayer, projectOwnerGuid, pwProjectGuid, task, uniqueContext, objectTypeCache);

                CurrentHierarchyDao.RecordInCurrentHierarchy(
                    connection, task.Object.ObjectId, HierarchyType.Project, projectOwnerGuid, task.DistRecordId);
            }

            HandleEventAsPrimaryObjectBegin(connection, task, SubscriptionHierarchy, HierarchyType.Project, projectOwnerGuid);

            // fetch project id from project master
            Guid projIdGuid = GetEbProjectGuidFromUri(task.Object, uniqueContext);

            // update current hierarchy with project id - all other object types are updated before or right after this update.
            CurrentHierarchyDao.RecordInCurrentHierarchy(
                connection, task.Object.ObjectId, HierarchyType.TrEbProjects, projIdGuid, task.DistRecordId);

            // This runs after the TrEbProjects record is written and before
            // HandleEventAsPrimaryObjectEnd; its returned distributions are discarded here, unlike
            // in UpdateReferences.
            EventAssignmentDao.IntroduceReferencedObjectToDonorSubscriptions(connection, task.QueueEntryId,
                HierarchyType.Project, task.Object.ObjectId, 
                HierarchyType.TrEbProjects, projIdGuid);

            HandleEventAsPrimaryObjectEnd(connection, task);
        }

        /// <summary>
        /// Called only from ProcessSubscriptionChange. It reintroduces the eb project to donor
        /// subscriptions, then, for each returned distribution, queues a task that gives that
        /// subscription the issues referencing the eb project. Finally, it propagates the change to
        /// the project's dependants.
        /// </summary>
        private void UpdateReferences(IScopedConnection connection, DistributionTask task, Guid uniqueContext)
        {
            Guid projIdGuid = GetEbProjectGuidFromUri(task.Object, uniqueContext);

            // receiver wants to have the events for what have it
            var anDistributions = EventAssignmentDao.IntroduceReferencedObjectToDonorSubscriptions(connection, task.QueueEntryId,
                HierarchyType.Project, task.Object.ObjectId,
                HierarchyType.TrEbProjects, projIdGuid);

            foreach (var an in anDistributions)
            {
                // An empty result queues nothing; each returned entry adds its own task keyed by
                // its SubscriptionId.
                SubscriptionInheritanceDao.EnqueueGetReferencedTaskToDependants(connection, task.QueueEntryId, 
                    HierarchyType.TrEbProjectIssues, projIdGuid, an.SubscriptionId);
            }


            SubscriptionInheritanceDao.PropagateSubscriptionChangeTaskToDependants(connection, task.QueueEntryId,
                HierarchyType.Project, task.Object.ObjectId);
        }

        // ReSharper disable once RedundantOverridenMember
        public override void ProcessSubscriptionChange(IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {
            base.ProcessSubscriptionChange(connection, task, uniqueContext, objectTypeCache);

            // This runs after the base handling, so the reference updates follow the project's own
            // subscription change.
            UpdateReferences(connection, task, uniqueContext);
        }
    }
}
