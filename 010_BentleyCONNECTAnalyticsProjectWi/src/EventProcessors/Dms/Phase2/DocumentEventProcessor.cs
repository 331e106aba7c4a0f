/*
 * Processes phase-two events for document rows. A trigger capture handles the document as a
 * primary object under its project, then records it against a surrogate GUID built from the
 * project and item numbers, or removes it on delete. Subscription changes are pushed to that
 * document's attribute rows and to rows that depend on its document GUID. Both paths end by
 * introducing the document into the subscriptions of the users and workflow objects it references.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2
{
    class DocumentEventProcessor : DmsPhaseTwoEventProcessorAbc
    {
        public IRevisionCaptureDao RevisionCaptureDao { get; private set; }

        public DocumentEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer)
            : base(tableEntry, privateDataLayer)
        {
            RevisionCaptureDao = privateDataLayer.RevisionCaptureDao;
        }

        /// <summary>
        /// Introduces the document to the donor subscriptions of each object it references: up to
        /// three distinct users, and its workflow and workflow state when both resolve to GUIDs.
        /// </summary>
        void UpdateSharedObjects(DataLayer.Connection.IScopedConnection connection, DataLayer.Dto.DistributionTask task, System.Guid uniqueContext)
        {
            Guid? creatorGuid = GetUserGuid(task.Object, "o_creatorno", uniqueContext);
            if (creatorGuid != null)
            {
                EventAssignmentDao.IntroduceReferencedObjectToDonorSubscriptions(connection, task.QueueEntryId,
                    HierarchyType.ProjectSpace, HierarchyType.Project, task.Object.ObjectId,
                    HierarchyType.DmsUser, creatorGuid.Value);
            }
            Guid? updaterGuid = GetUserGuid(task.Object, "o_updaterno", uniqueContext);
            // The updater is skipped when it matches the creator, so a document created and last
            // updated by the same user is introduced only once for that user.
            if (updaterGuid != null && updaterGuid != creatorGuid)
            {
                EventAssignmentDao.IntroduceReferencedObjectToDonorSubscriptions(connection, task.QueueEntryId,
                   HierarchyType.ProjectSpace, HierarchyType.Project, task.Object.ObjectId,
                   HierarchyType.DmsUser, updaterGuid.Value);
            }
            Guid? files_updaterGuid = GetUserGuid(task.Object, "o_fupdaterno", uniqueContext);
            // The file updater is introduced only when it differs from both the creator and the
            // updater, keeping each user GUID to at most one introduction.
            if (files_updaterGuid != null && files_updaterGuid != creatorGuid && files_updaterGuid != updaterGuid)
            {
                EventAssignmentDao.IntroduceReferencedObjectToDonorSubscriptions(connection, task.QueueEntryId,
                   HierarchyType.ProjectSpace, HierarchyType.Project, task.Object.ObjectId,
                   HierarchyType.DmsUser, files_updaterGuid.Value);
            }

            Guid? wfGuid = GetWorkflowGuid(task.Object, uniqueContext);
            Guid? wfStateGuid = GetWorkflowStateGuid(task.Object, uniqueContext);
            // Workflow introduction needs both GUIDs; if either the workflow or its state is
            // unresolved, neither introduction happens.
            if (wfGuid != null && wfStateGuid != null)
            {
                var introducedEntries = EventAssignmentDao.IntroduceReferencedObjectToDonorSubscriptions(connection, task.QueueEntryId,
                    HierarchyType.ProjectSpace, HierarchyType.Project,
                    task.Object.ObjectId,
                    HierarchyType.WorkflowDependants, wfGuid.Value);
                var introducedEntries2 = EventAssignmentDao.IntroduceReferencedObjectToDonorSubscriptions(connection, task.QueueEntryId,
                    HierarchyType.ProjectSpace, HierarchyType.Project,
                    task.Object.ObjectId,
                    HierarchyType.WorkflowStateDependants, wfStateGuid.Value);
                // Subscription ids from both calls are merged into a set, so ids {5, 7} and {7, 9}
                // enqueue one task each for 5, 7 and 9.
                var introducedSubscriptionIds = new HashSet<ulong>(introducedEntries.Concat(introducedEntries2).Select(e => e.SubscriptionId));

                foreach (var subId in introducedSubscriptionIds)
                {
                    // Every enqueued task targets the workflow's dependants by workflow GUID,
                    // including subscriptions that came only from the workflow-state introduction.
                    SubscriptionInheritanceDao.EnqueueGetReferencedTaskToDependants(connection, task.QueueEntryId,
                        HierarchyType.WorkflowDependants, wfGuid.Value, subId);
                }
            }
        }

        /// <summary>
        /// Shared-object introduction runs after the hierarchy update and also runs for deletes.
        /// </summary>
        public override void ProcessTriggerCapture(DataLayer.Connection.IScopedConnection connection, DataLayer.Dto.DistributionTask task, System.Guid uniqueContext, EventProcessors.Phase1.ObjectTypeCache objectTypeCache)
        {
            var projGuid = new Guid((string)task.Object.Record.Content.Data["o_projguid"]);
            HandleEventAsPrimaryObject(connection, task, HierarchyType.ProjectSpace, HierarchyType.Project, projGuid);
            if (task.EventOrigin != RevisionRecordOrigin.Delete)
            {
                // The surrogate GUID is derived from o_projectno and o_itemno;
                // EnvAttrEventProcessor uses the same derivation, which lets attribute rows find
                // this document.
                Guid documentSurrogateGuid = DmsPhaseTwoEventProcessorAbc.GetDocumentSurrogateGuid(task.Object, "o_projectno", "o_itemno", uniqueContext);
                CurrentHierarchyDao.RecordInCurrentHierarchy(connection, task.Object.ObjectId, HierarchyType.DocSurrogateId, documentSurrogateGuid, task.DistRecordId);
            }
            else
            {
                CurrentHierarchyDao.RemoveFromCurrentHierarchy(connection, task.Object.ObjectId);
            }

            UpdateSharedObjects(connection, task, uniqueContext);
        }

        /// <summary>
        /// Pushes a subscription change on the document down to attribute rows recorded under
        /// DocAttributes with the same surrogate GUID, then onto the document itself and its
        /// DocGuidDependants children, then refreshes shared-object introductions.
        /// </summary>
        public override void ProcessSubscriptionChange(DataLayer.Connection.IScopedConnection connection, DataLayer.Dto.DistributionTask task, System.Guid uniqueContext, EventProcessors.Phase1.ObjectTypeCache objectTypeCache)
        {
            var docGuid = DmsPhaseTwoEventProcessorAbc.GetDocumentSurrogateGuid(task.Object, "o_projectno", "o_itemno", uniqueContext);
            SubscriptionInheritanceDao.PropagateSubscriptionChangeTaskToDependants(connection, task.QueueEntryId, HierarchyType.DocAttributes, docGuid);
            EventAssignmentDao.DeriveFromSubscriptionChangeTaskOntoSelfAndChildren(connection, task.QueueEntryId, task.Object.ObjectId, HierarchyType.DocGuidDependants);
            UpdateSharedObjects(connection, task, uniqueContext);
        }
    }
}
