/*
 * Handles trigger captures for DMS project-property rows, acting only on the property whose class
 * GUID and property ID match the project-space data constants. That property's string value is
 * parsed as the parent project-space GUID (skipped on delete) and recorded in the ProjectSpace
 * current hierarchy. When the parent differs from the previous one, subscription change tasks are
 * queued for the move from old parent to new. An empty parent then removes the hierarchy entry;
 * otherwise a project-space record is made sure to exist for the parent. Subscription change tasks
 * are passed on to dependants in the ProjectSpace hierarchy.
 */
using System;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2 {
    /// <summary>
    /// ProjProp is a special Dms object.
    /// If it is a project space identifier, parent hierarchy can be determined from its value.
    /// All other data is dealt with generically.
    /// </summary>
    internal class DmsProjPropEventProcessor : DmsPhaseTwoEventProcessorAbc {
        public DmsProjPropEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer)
            : base(tableEntry, privateDataLayer) {
                ProjectSpaceRecordDao = privateDataLayer.ProjectSpaceRecordDao;
        }

        public IProjectSpaceRecordDao ProjectSpaceRecordDao { get; private set; }

        public override void ProcessTriggerCapture(IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache) {
            // This data only applies to project subscriptions.
            var data = task.Object.Record.Content.Data;
            // new Guid(string) throws on a malformed class GUID, unlike the TryParse used for the
            // value below.
            Guid classGuid = new Guid((string)data["o_classguid"]);
            if (classGuid != DmsSubscriptionDao.ProjectSpaceDataGuid)
                return;
            var propId  = Convert.ToInt32(task.Object.Record.Content.Data["o_propid"]);
            if (propId != DmsSubscriptionDao.ProjectSpaceDataPropId)
                return;

            // The cast gives null for a null value, and TryParse then fails and leaves the parent
            // empty.
            var parentGuid = (string)data["o_stringval"];

            // If it is a delete it is not necessary to attempt to parse the data.
            Guid parentObjectGuid = Guid.Empty;
            switch (task.EventOrigin) {
                case RevisionRecordOrigin.Delete:
                    break;
                default:
                    // A failed parse leaves parentObjectGuid as Guid.Empty, so an unparseable
                    // value is handled like a delete: the hierarchy entry is removed further down.
                    Guid.TryParse(parentGuid, out parentObjectGuid);
                    break;
            }

            // Subscription propagation
            var data2 = CurrentHierarchyDao.RecordInCurrentHierarchy(connection, task.Object.ObjectId, HierarchyType.ProjectSpace,
                parentObjectGuid, task.DistRecordId);

            // A missing previous value counts as Empty. Example: no previous value and new parent
            // G queues a change from Empty to G, while no previous value and an empty new parent
            // queues nothing.
            var prevParentGuid = data2.PreviousValue ?? Guid.Empty;
            if (parentObjectGuid != prevParentGuid) { // PostCondition: Current hierarchy was updated
                SubscriptionInheritanceDao.EnqueueSubscriptionChangeTasksFromParentChange(connection, task.QueueEntryId,
                    HierarchyType.ProjectSpace, prevParentGuid, parentObjectGuid);
            }

            // Removal comes after recording and queuing, so the parent change is computed against
            // the old value before the entry goes away.
            if (parentObjectGuid == Guid.Empty) {
                CurrentHierarchyDao.RemoveEntryFromCurrentHierarchy(connection, task.Object.ObjectId, HierarchyType.ProjectSpace);
            } else {
                ProjectSpaceRecordDao.EnsureProjectSpaceRecord(connection, parentObjectGuid);
            }
        }

        public override void ProcessSubscriptionChange(IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache) {
            // Replaces the base behaviour of deriving event assignments; here the change task is
            // passed down to objects beneath this one in the ProjectSpace hierarchy.
            SubscriptionInheritanceDao.PropagateSubscriptionChangeTaskToDependants(connection, task.QueueEntryId, HierarchyType.ProjectSpace, task.Object.ObjectId);
        }
    }
}
