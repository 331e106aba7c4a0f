using System;
using System.IO;
using System.Linq;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2 {
    /// <summary>
    /// Something of note: projectspaces with a single entry will never have a parent nor children.
    /// projectspaces are subscription "roots".
    /// 
    /// Updating subscription is the responsibility of this object because changing a subscription will alter the 'history' of an object,
    /// and maintaining history is phase two's job.
    /// </summary>
    internal class ProjectSpacesRecordEventProcessor : DmsPhaseTwoEventProcessorAbc {
        public ProjectSpacesRecordEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer)
            : base(tableEntry, privateDataLayer) { }

        public override void ProcessTriggerCapture(IScopedConnection connection, DistributionTask task, System.Guid uniqueContext, ObjectTypeCache objectTypeCache) {
            switch (task.EventOrigin) {
                case RevisionRecordOrigin.Delete:
                    CurrentHierarchyDao.RemoveFromCurrentHierarchy(connection, task.Object.ObjectId);
                    break;
                default:
                    // Guarantee that this object is understood as a subscription
                    CurrentHierarchyDao.RecordInCurrentHierarchy(connection, task.Object.ObjectId, HierarchyType.ProjectSpace, Guid.Empty, task.DistRecordId);
                    // Ensure there is some subscription including this object.
                    SubscriptionDao.EnsureCandidateSubscription(connection, task.Object.ObjectId, task.Object.ObjectId);
                    break;
            }
        }

        public override void ProcessSubscriptionActivation(IScopedConnection connection, DistributionTask task, System.Guid uniqueContext) {
            if (task.SubscriptionId == null)
                throw new InvalidDataException();

            var rootSub = SubscriptionDao.ActivateSubscription(connection, task.SubscriptionId.Value);
            if (rootSub == null) {
                // Conflicts with non-root subscription. Bail.
                return;
            }
            // Indicate that there is new data from this subscription such that the distribution queue will see it on its next pull.
            if (rootSub.StartTime == null)
                throw new InvalidDataException();
            DataLayer.DistributionQueueDao.EnqueueTask(connection, DistributionQueueTaskType.SubscriptionChange,
                task.DistRecordId, RevisionRecordOrigin.SubscriptionExpand, task.RevisionNumber, rootSub.StartTime.Value, task.OrdinalNumber,
                rootSub.RowId, task.DistRecordId);
        }

        public override void ProcessSubscriptionChange(IScopedConnection connection, DistributionTask task, System.Guid uniqueContext, ObjectTypeCache objectTypeCache) {
            SubscriptionInheritanceDao.PropagateSubscriptionChangeTaskToDependants(connection, task.QueueEntryId, HierarchyType.ProjectSpace, task.Object.ObjectId);
        }
    }
}
