/*
 * Attaches each captured audit-trail event to the audit-trail root subscription, if one exists, by
 * recording an event assignment that carries the task's origin, revision number and timestamp.
 */
using System;
using System.Runtime.InteropServices;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2
{
    class AuditActionEventProcessor : PhaseTwoEventProcessorAbc {

        public AuditActionEventProcessor (HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer) : base(tableEntry, privateDataLayer) {
        }

        public override void ProcessTriggerCapture (IScopedConnection connection, DistributionTask task,Guid uniqueContext, ObjectTypeCache objectTypeCache) {
            var root = this.SubscriptionDao.FindSubscription(connection, KnownFeatures.AuditTrailSubscription);
            // A null result means no audit-trail subscription is set up, so the event is dropped
            // without any assignment being written.
            if(root != null) {
                // The false flag and the 0 are fixed for every audit event; only the record id,
                // origin, revision and timestamp vary with the task.
                this.EventAssignmentDao.RecordEvent(connection, task.DistRecordId, root.RowId, false,
                    task.EventOrigin, 0, task.RevisionNumber, task.TimestampUtc);
            }
        }

    }
}
