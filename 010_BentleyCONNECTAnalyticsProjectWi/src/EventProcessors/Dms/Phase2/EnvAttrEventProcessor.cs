/*
 * Processes phase-two trigger captures for document attribute rows. The row is tied to its
 * document through the surrogate GUID built from the project and item numbers. Project-space and
 * project assignments are derived from the document rows recorded under that surrogate. The
 * attribute row is then recorded under DocAttributes, or removed on delete.
 */
using System;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2
{
    class EnvAttrEventProcessor : DmsPhaseTwoEventProcessorAbc
    {
        public IRevisionCaptureDao RevisionCaptureDao { get; private set; }

        public EnvAttrEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer)
            : base(tableEntry, privateDataLayer)
        {
            RevisionCaptureDao = privateDataLayer.RevisionCaptureDao;
        }

        public override void ProcessTriggerCapture(DataLayer.Connection.IScopedConnection connection, DataLayer.Dto.DistributionTask task, System.Guid uniqueContext, EventProcessors.Phase1.ObjectTypeCache objectTypeCache)
        {
            // A delete whose captured record lacks o_projectno or o_itemno cannot rebuild the
            // surrogate GUID, so the only step left is removing the row.
            if (task.EventOrigin == RevisionRecordOrigin.Delete && (!(task.Object.Record.Content.Data.ContainsKey("o_projectno") && task.Object.Record.Content.Data.ContainsKey("o_itemno"))))
            {
                // DocGuid unknown => removal only
                CurrentHierarchyDao.RemoveFromCurrentHierarchy(connection, task.Object.ObjectId);
            }
            else
            {
                Guid documentSurrogateGuid = DmsPhaseTwoEventProcessorAbc.GetDocumentSurrogateGuid(task.Object, "o_projectno", "o_itemno", uniqueContext);
                // Takes project-space and project assignments from the document rows that
                // DocumentEventProcessor recorded under DocSurrogateId with this GUID; this runs
                // for deletes too whenever both keys are present.
                EventAssignmentDao.DeriveFromCurrentHierachyOfChildren(connection, task.QueueEntryId, documentSurrogateGuid,
                    HierarchyType.DocSurrogateId, HierarchyType.ProjectSpace, HierarchyType.Project);
                if (task.EventOrigin != RevisionRecordOrigin.Delete)
                {
                    // Recording under DocAttributes with the surrogate GUID is what lets
                    // DocumentEventProcessor.ProcessSubscriptionChange propagate to this row.
                    CurrentHierarchyDao.RecordInCurrentHierarchy(connection, task.Object.ObjectId, HierarchyType.DocAttributes, documentSurrogateGuid, task.DistRecordId);
                }
                else
                {
                    CurrentHierarchyDao.RemoveFromCurrentHierarchy(connection, task.Object.ObjectId);
                }
            }
        }
    }
}
