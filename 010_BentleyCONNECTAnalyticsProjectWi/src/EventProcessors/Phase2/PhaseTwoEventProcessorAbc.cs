/*
 * Base for phase-two processors: the constructor takes DAOs from the private data layer, builds
 * queue and record API wrappers, and keeps the hooked table's info and object type. Subclasses
 * implement trigger capture; by default a subscription change derives event assignments from the
 * change task, and activation does nothing. The primary-object helper records the object's parent
 * in the current hierarchy. If the parent changed, it queues subscription change tasks and derives
 * event assignments from the old and new ancestors; if not, it derives them from the current
 * hierarchy. Deletes are then removed from the hierarchy, after the derivation has used it.
 */
using System;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2 {
    /// <summary>
    /// A class that knows how to process one exchanged queue entry.
    /// </summary>
    internal abstract class PhaseTwoEventProcessorAbc : IPhaseTwoEventProcessor {
        public string ObjectType { get; private set; }

        public HookedTable TableInfo { get; private set; }

        public IPrivateDataLayer DataLayer { get; private set; }

        public ISubscriptionDao SubscriptionDao { get; private set; }

        public ICurrentHierarchyDao CurrentHierarchyDao { get; private set; }

        public ISubscriptionInheritanceDao SubscriptionInheritanceDao { get; private set; }

        public IEventAssignmentDao EventAssignmentDao { get; private set; }

        public IDistributionQueueApi DistributionQueueApi { get; private set; }

        public IDistributionRecordApi DistributionRecordApi { get; private set; }

        public IDistributionRecordDao DistributionRecordDao { get; private set; }

        public ISnapshotDao SnapshotDao { get; private set; }

        public IObjectTypesDao ObjectTypesDao { get; private set; }

        /// <summary>
        /// DistributionQueueApi and DistributionRecordApi are new instances for each processor; the
        /// other members are taken from the data layer.
        /// </summary>
        protected PhaseTwoEventProcessorAbc(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer) {
            TableInfo = tableEntry.TableInfo;
            ObjectType = tableEntry.ObjectType;
            SubscriptionDao = privateDataLayer.SubscriptionDao;
            CurrentHierarchyDao = privateDataLayer.CurrentHierarchyDao;
            SubscriptionInheritanceDao = privateDataLayer.SubscriptionInheritanceDao;
            EventAssignmentDao = privateDataLayer.EventAssignmentDao;
            DistributionQueueApi = new DistributionQueueApi(privateDataLayer);
            DistributionRecordApi = new DistributionRecordApi(privateDataLayer);
            SnapshotDao = privateDataLayer.SnapshotDao;
            DistributionRecordDao = privateDataLayer.DistributionRecordDao;
            ObjectTypesDao = privateDataLayer.ObjectTypesDao;
            DataLayer = privateDataLayer;
        }

        /// <summary>
        /// Implemented in the subclass. Must complete all work related to the trigger which was captured to DIST_QUEUE.
        /// </summary>
        public abstract void ProcessTriggerCapture(IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache);

        /// <summary>
        /// Derives event assignments from the change task identified by its queue entry ID; the DMS
        /// project-space processors override this to propagate to dependants instead.
        /// </summary>
        virtual public void ProcessSubscriptionChange(IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache) {
            EventAssignmentDao.DeriveFromSubscriptionChangeTask(connection, task.QueueEntryId);
        }

        /// <summary>
        /// Empty by default; ProjectSpacesRecordEventProcessor overrides it to activate the
        /// subscription and queue an expansion task.
        /// </summary>
        virtual public void ProcessSubscriptionActivation(IScopedConnection connection, DistributionTask task, Guid uniqueContext) { }

        /// <summary>
        /// When the subscription hierarchy equals the inheritance hierarchy, the single-hierarchy
        /// overloads are used; when they differ, both types are passed to the DAO calls.
        /// </summary>
        protected HierarchyUpdateResult HandleEventAsPrimaryObjectBegin(IScopedConnection connection, DistributionTask task,
            HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType, Guid parentGuid) {
                // The hierarchy is recorded first, so WasUpdated and PreviousValue describe this
                // event's parent change.
                HierarchyUpdateResult curHierarchyResult = CurrentHierarchyDao.RecordInCurrentHierarchy(connection, task.Object.ObjectId, inheritanceHierarchyType, parentGuid, task.DistRecordId);
                // Subscription propagation
                if (curHierarchyResult.WasUpdated) {
                    // Relies on PreviousValue being set whenever WasUpdated is true; a null here
                    // would throw InvalidOperationException.
                    Guid oldAncestorGuid = curHierarchyResult.PreviousValue.Value;

                    if (subHierarchyType != inheritanceHierarchyType) {
                        // Change tasks are queued for the move from old ancestor to new, then
                        // assignments for this event are derived using both ancestors.
                        SubscriptionInheritanceDao.EnqueueSubscriptionChangeTasksFromParentChange(connection, task.QueueEntryId, subHierarchyType, inheritanceHierarchyType, oldAncestorGuid, parentGuid);
                        EventAssignmentDao.DeriveFromUnaffectedCurrentHierachy(connection, task.QueueEntryId, task.Object.ObjectId, subHierarchyType, inheritanceHierarchyType, oldAncestorGuid, parentGuid);
                    } else {
                        SubscriptionInheritanceDao.EnqueueSubscriptionChangeTasksFromParentChange(connection, task.QueueEntryId, inheritanceHierarchyType, oldAncestorGuid, parentGuid);
                        EventAssignmentDao.DeriveFromUnaffectedCurrentHierachy(connection, task.QueueEntryId, task.Object.ObjectId, inheritanceHierarchyType, oldAncestorGuid, parentGuid);
                    }
                } else {
                    // With an unchanged parent, no change tasks are queued and assignments come
                    // from the current hierarchy as it stands.
                    if (subHierarchyType != inheritanceHierarchyType) {
                        EventAssignmentDao.DeriveFromCurrentHierachy(connection, task.QueueEntryId, task.Object.ObjectId, subHierarchyType, inheritanceHierarchyType);
                    } else {
                        EventAssignmentDao.DeriveFromCurrentHierachy(connection, task.QueueEntryId, task.Object.ObjectId, inheritanceHierarchyType);
                    }
                }

            // Returned so subclasses can check whether the parent changed.
            return curHierarchyResult;
        }

        /// <summary>
        /// Kept apart from the begin step so subclasses can do work between derivation and cleanup.
        /// </summary>
        protected void HandleEventAsPrimaryObjectEnd(IScopedConnection connection, DistributionTask task) {
            // Clean up the current hierarchy if the object is deleted.
            switch (task.EventOrigin) {
                case RevisionRecordOrigin.Delete:
                    // Removal happens only after assignments were derived, so a delete event still
                    // gets assignments from the hierarchy it belonged to.
                    CurrentHierarchyDao.RemoveFromCurrentHierarchy(connection, task.Object.ObjectId);
                    break;
            }
        }

        protected HierarchyUpdateResult HandleEventAsPrimaryObject(IScopedConnection connection, DistributionTask task,
            HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType, Guid parentGuid) {
            // The begin step must run before the end step; running it after would remove a deleted
            // object before its assignments are derived.
            HierarchyUpdateResult curHierarchyResult = HandleEventAsPrimaryObjectBegin(connection, task, subHierarchyType, inheritanceHierarchyType, parentGuid);
            HandleEventAsPrimaryObjectEnd(connection, task);
            return curHierarchyResult;
        }
    }
}
