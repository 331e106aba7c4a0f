/*
 * Processes phase-two trigger captures for transmittal project rows. The row is handled as a
 * primary object under the project-space and project hierarchies, keyed by the project GUID read
 * from the captured record. A delete event then also drops the row from the current hierarchy.
 */
using System;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2
{
    class DmsTransmittalProjectEventProcessor : PhaseTwoEventProcessorAbc
    {
        public DmsTransmittalProjectEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer)
            : base(tableEntry, privateDataLayer)
        {
        }

        public override void ProcessTriggerCapture(DataLayer.Connection.IScopedConnection connection, DataLayer.Dto.DistributionTask task, System.Guid uniqueContext, EventProcessors.Phase1.ObjectTypeCache objectTypeCache)
        {
            // The o_projguid value must be a GUID string; otherwise the Guid constructor throws.
            var projGuid = new Guid((string)task.Object.Record.Content.Data["o_projguid"]);

            HandleEventAsPrimaryObject(connection, task, HierarchyType.ProjectSpace, HierarchyType.Project, projGuid);

            // Only deletes touch the current hierarchy here; inserts and updates leave it to the
            // primary-object handling above.
            if (task.EventOrigin == RevisionRecordOrigin.Delete)
            {
                CurrentHierarchyDao.RemoveFromCurrentHierarchy(connection, task.Object.ObjectId);
            }
        }
    }
}
