/*
 * Phase-two handling for transmittal project participants, parameterised by the subscription
 * hierarchy. A trigger capture is wrapped in HandleEventAsPrimaryObjectBegin and
 * HandleEventAsPrimaryObjectEnd. Between them the participant is recorded under the
 * person-dependants hierarchy keyed by its account GUID and introduced to donor subscriptions, and
 * each resulting subscription gets a referenced-GET task. Subscription changes add a
 * referenced-GET for the account on top of the base handling.
 */
using System;
using System.Collections.Generic;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals.Phase2
{
    internal class TrProjectParticipantEventProcessor : TrPhaseTwoEventProcessorAbc
    {
        public TrProjectParticipantEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer, HierarchyType subscriptionHierarchy)
                : base(tableEntry, privateDataLayer, subscriptionHierarchy)
        {
        }

        public override void ProcessTriggerCapture(IScopedConnection connection, DistributionTask task, Guid uniqueContext,
                EventProcessors.Phase1.ObjectTypeCache objectTypeCache)
        {
            Guid pwProjGuid = GetProjectGuid(task.Object, uniqueContext, "projects_id");
            // The project GUID comes from the projects_id field and scopes the primary-object
            // handling under the Project hierarchy.
            HandleEventAsPrimaryObjectBegin(connection, task, this.SubscriptionHierarchy, HierarchyType.Project, pwProjGuid);

            Guid pwAccGuid = GetAccountGuid(task.Object, uniqueContext, "accounts_id");
            // The account GUID from accounts_id is the parent key for this hierarchy record and
            // for the donor-subscription and referenced-GET calls below.
            CurrentHierarchyDao.RecordInCurrentHierarchy(
                    connection, task.Object.ObjectId, HierarchyType.TrEbPersonDependants, pwAccGuid, task.DistRecordId);

            List<EventAssignmentDaoEntry> hookOnStuff;
            // For the Project hierarchy the shorter overload is used; any other subscription
            // hierarchy is passed alongside Project.
            if (this.SubscriptionHierarchy == HierarchyType.Project)
            {
                // Standard implicit project subscription (usually traditional inheritance, but trinkets possible)
                hookOnStuff = EventAssignmentDao.IntroduceReferencedObjectToDonorSubscriptions(
                        connection, task.QueueEntryId, HierarchyType.Project, task.Object.ObjectId,
                        HierarchyType.TrEbPersonDependants, pwAccGuid);
            }
            else
            {
                // Non-project subscription (doesn't pass the project GUID)
                hookOnStuff = EventAssignmentDao.IntroduceReferencedObjectToDonorSubscriptions(
                        connection, task.QueueEntryId,
                        this.SubscriptionHierarchy, HierarchyType.Project, task.Object.ObjectId,
                        HierarchyType.TrEbPersonDependants, pwAccGuid);
            }
            // Each returned subscription gets a task to GET the account-keyed referenced data; an
            // empty list enqueues nothing.
            foreach (EventAssignmentDaoEntry subWanting in hookOnStuff)
            {
                SubscriptionInheritanceDao.EnqueueGetReferencedTaskToDependants(
                        connection, task.QueueEntryId, HierarchyType.TrEbPersonDependants, pwAccGuid,
                        subWanting.SubscriptionId);
            }
            // Closes the Begin call above, so the hierarchy and subscription steps sit between the
            // two.
            HandleEventAsPrimaryObjectEnd(connection, task);
        }


        public override void ProcessSubscriptionChange(IScopedConnection connection, DistributionTask task, Guid uniqueContext,
                EventProcessors.Phase1.ObjectTypeCache objectTypeCache)
        {
            base.ProcessSubscriptionChange(connection, task, uniqueContext, objectTypeCache);
            // The above already handles the object to which the subscription is directly attached (no need to enqueue an object GET there).
            // However it does not handle the object's dependants or the references the changes brings along.

            // Enqueue GET references for the object to which the subscription is directly attached
            Guid pwAccGuid = GetAccountGuid(task.Object, uniqueContext, "accounts_id");
            // Base handling has already run, but a missing subscription id still throws
            // ArgumentException before the referenced GET is enqueued.
            if (!task.SubscriptionId.HasValue)
            {
                throw new System.ArgumentException("task.SubscriptionId.HasValue");
            }
            SubscriptionInheritanceDao.EnqueueGetReferencedTaskToObject(
                    connection, task.QueueEntryId, HierarchyType.TrEbPersonDependants, pwAccGuid, task.SubscriptionId.Value);
        }
    }
}
