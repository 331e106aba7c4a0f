/*
 * Phase-two handling for transmittal project-owner objects under the Project hierarchy. Trigger
 * captures record the object in the current hierarchy, or remove it on a delete. HookOnProject
 * enqueues an owner capture. When a new subscription was published for an inserted event, it also
 * activates that subscription synchronously and enqueues a project AD through EnqueueProjectAd.
 * Subscription activation enqueues a repopulating subscription-change task and the project AD, and
 * subscription changes propagate to dependants.
 */
using System;
using System.Collections.Generic;
using System.IO;
using Bentley.Logging;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals.Phase2
{
    internal class TrProjectOwnerEventProcessor : TrPhaseTwoEventProcessorAbc
    {
        public TrProjectOwnerEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer)
                : base(tableEntry, privateDataLayer, HierarchyType.Project)
        {
        }

        public override void ProcessTriggerCapture(IScopedConnection connection, DistributionTask task, Guid uniqueContext,
                EventProcessors.Phase1.ObjectTypeCache objectTypeCache)
        {
            // Every origin but Delete, such as Insert or Repopulate, records the object under
            // Project with an empty parent GUID and its distribution record.
            if (task.EventOrigin != RevisionRecordOrigin.Delete)
            {
                CurrentHierarchyDao.RecordInCurrentHierarchy(connection, task.Object.ObjectId, HierarchyType.Project,
                        Guid.Empty, task.DistRecordId);
            }
            else
            {
                CurrentHierarchyDao.RemoveFromCurrentHierarchy(connection, task.Object.ObjectId);
            }
        }

        /// <summary>
        /// The task's object id is taken as the transmittal project GUID, while projOwnerGuid keys
        /// both the owner capture and the subscription.
        /// </summary>
        public static void HookOnProject(IScopedConnection connection, IPrivateDataLayer dataLayer,
                Guid projOwnerGuid, Guid pwProjGuid,
                DistributionTask task, Guid uniqueContext,
                EventProcessors.Phase1.ObjectTypeCache objectTypeCache)
        {
            string objType = HookedTableCollection.Tms["%BentleyTransmittals.ProjectOwner%"].ObjectType;
            ulong objTypeObjId = objectTypeCache.GetObjectTypeId(connection, objType);

            Guid tmsProjGuid = task.Object.ObjectId;

            RevisionCapture capture = RevisionCapture.MakeProjectOwnerCapture(
                    projOwnerGuid, tmsProjGuid, pwProjGuid,
                    task.Object.Record.Header.RevisionId, task.RevisionNumber, task.TimestampUtc.Value);

            DistributionQueueApi dqApi = new DistributionQueueApi(dataLayer);
            // A null entry id here suppresses the activation and the AD enqueue below.
            ulong? newOwnerQueueEntryId = dqApi.EnqueueTriggerCaptureProcessing(connection, capture, objTypeObjId);

            // Dirty nesting of hacks here to ensure AD on project is published where necessary
            {
                bool didCreatePublish;
                RootSubscriptionEntry owningSub =
                        dataLayer.SubscriptionDao
                                .EnsureUnpublishedSubscription(connection, projOwnerGuid, "project own redistribution queue", projOwnerGuid, out didCreatePublish);
                // All three conditions must hold: didCreatePublish is true, the owner capture got
                // an entry id, and the event is an Insert. An Update, for example, skips both
                // activation and the AD.
                if (didCreatePublish && newOwnerQueueEntryId.HasValue && task.EventOrigin == RevisionRecordOrigin.Insert)
                {
                    owningSub = dataLayer.SubscriptionDao.ActivateSubscriptionSynchronously(connection, owningSub.RowId);
                    // A start time is still required after synchronous activation; without one
                    // this throws before the AD is enqueued.
                    if (!owningSub.StartTime.HasValue)
                    {
                        throw new NullReferenceException();
                    }

                    // Finally now that the subscription is definitely there, enqueue the AD on project (albeit in the past)
                    EnqueueProjectAd(connection, dataLayer, tmsProjGuid, pwProjGuid, projOwnerGuid, task, uniqueContext);
                }
            }
        }

        /// <summary>
        /// The AD reuses the triggering task's revision id, revision number and timestamp. Its GUID
        /// comes from the PW project GUID and the unique context, and its type id comes from
        /// EnsureObjectTypeRecord rather than the object type cache.
        /// </summary>
        private static void EnqueueProjectAd(IScopedConnection connection, IPrivateDataLayer dataLayer,
                Guid tmsProjGuid, Guid pwProjGuid, Guid ownerGuid,
                DistributionTask task, Guid uniqueContext)
        {
            string adObjType = HookedTableCollection.Tms["%BentleyTransmittals.ProjectAd%"].ObjectType;
            ulong adObjTypeObjId = dataLayer.ObjectTypesDao.EnsureObjectTypeRecord(connection, adObjType);
            Guid adGuid = GetProjectAdGuid(pwProjGuid, uniqueContext);
            RevisionCapture adCapture = RevisionCapture.MakeProjectAdCapture(
                    adGuid, tmsProjGuid, pwProjGuid, ownerGuid,
                    task.Object.Record.Header.RevisionId, task.RevisionNumber, task.TimestampUtc.Value);
            DistributionQueueApi dqApi = new DistributionQueueApi(dataLayer);
            dqApi.EnqueueTriggerCaptureProcessing(connection, adCapture, adObjTypeObjId);
        }

        /// <summary>
        /// Activation comes first because the resulting start time stamps the subscription-change
        /// task. A missing subscription id or start time throws InvalidDataException before
        /// anything is enqueued.
        /// </summary>
        public override void ProcessSubscriptionActivation(IScopedConnection connection, DistributionTask task, Guid uniqueContext)
        {
            if (!task.SubscriptionId.HasValue)
            {
                throw new InvalidDataException();
            }

            RootSubscriptionEntry sub = SubscriptionDao.ActivateSubscription(connection, task.SubscriptionId.Value);
            if (!sub.StartTime.HasValue)
            {
                throw new InvalidDataException();
            }
            // Enqueues a Repopulate subscription-change task for the same distribution record,
            // carrying the task's ordinal number and the subscription row id.
            DataLayer.DistributionQueueDao.EnqueueTask(connection, DistributionQueueTaskType.SubscriptionChange, task.DistRecordId,
                    RevisionRecordOrigin.Repopulate, task.RevisionNumber, sub.StartTime.Value, task.OrdinalNumber,
                    sub.RowId, task.DistRecordId);

            // The content is read as a string-keyed dictionary whose PwGuid and TrGuid entries
            // must be GUID strings. The object id itself serves as the owner GUID.
            Guid pwProjGuid = new Guid((string)((IDictionary<string, object>)task.Object.Record.Content.Data)["PwGuid"]);
            Guid tmsProjGuid = new Guid((string)((IDictionary<string, object>)task.Object.Record.Content.Data)["TrGuid"]);
            EnqueueProjectAd(connection, DataLayer, tmsProjGuid, pwProjGuid, task.Object.ObjectId, task, uniqueContext);
        }

        /// <summary>
        /// Only propagation to Project-hierarchy dependants happens here; no base handling runs.
        /// </summary>
        public override void ProcessSubscriptionChange(IScopedConnection connection, DistributionTask task, Guid uniqueContext,
                EventProcessors.Phase1.ObjectTypeCache objectTypeCache)
        {
            SubscriptionInheritanceDao.PropagateSubscriptionChangeTaskToDependants(
                    connection, task.QueueEntryId, HierarchyType.Project, task.Object.ObjectId);
        }
    }
}
