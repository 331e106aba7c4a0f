/*
 * Processes phase-two trigger captures for transmittal file rows. It reads the document GUID from
 * the captured record and derives event assignments from that document's current project-space and
 * project hierarchy. It then records the row as a dependant of that document, or removes it from
 * the current hierarchy when the event is a delete.
 */
using System;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2
{
    class DmsTransmittalFileEventProcessor : PhaseTwoEventProcessorAbc
    {
        public DmsTransmittalFileEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer)
            : base(tableEntry, privateDataLayer)
        {
        }

        public override void ProcessTriggerCapture(DataLayer.Connection.IScopedConnection connection, DataLayer.Dto.DistributionTask task, System.Guid uniqueContext, EventProcessors.Phase1.ObjectTypeCache objectTypeCache)
        {
            // The o_docguid value must be a GUID string; a null or malformed value makes the Guid
            // constructor throw and fails the task.
            var docGuid = new Guid((string)task.Object.Record.Content.Data["o_docguid"]);
            // Assignment derivation runs before the origin check, so deletes still inherit the
            // document's project-space and project assignments before the row leaves the
            // hierarchy.
            EventAssignmentDao.DeriveFromCurrentHierachy(connection, task.QueueEntryId, docGuid, HierarchyType.ProjectSpace, HierarchyType.Project);
            if (task.EventOrigin != RevisionRecordOrigin.Delete)
            {
                // Non-delete events link the row under DocGuidDependants keyed by the document
                // GUID, tagged with the distribution record id.
                CurrentHierarchyDao.RecordInCurrentHierarchy(connection, task.Object.ObjectId, HierarchyType.DocGuidDependants, (Guid)docGuid, task.DistRecordId);
            }
            else
            {
                CurrentHierarchyDao.RemoveFromCurrentHierarchy(connection, task.Object.ObjectId);
            }
        }
    }
}
