/*
 * Processes phase-two trigger captures for ODS attribute rows. The row is recorded under the
 * attribute GUID resolved from ATTRID. For non-delete events, the classes linked to that attribute
 * are found and project-space and project assignments are derived under ProjectTypes for each one.
 * For deletes, the row is removed from the current hierarchy instead.
 */
using System;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2
{
    class OdsAttributeDbEventProcessor : DmsPhaseTwoEventProcessorAbc
    {
        public OdsAttributeDbEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer)
            : base(tableEntry, privateDataLayer)
        {
        }

        public override void ProcessTriggerCapture(DataLayer.Connection.IScopedConnection connection, DataLayer.Dto.DistributionTask task, System.Guid uniqueContext, EventProcessors.Phase1.ObjectTypeCache objectTypeCache)
        {
            // An unresolved ATTRID stops the task with an exception before any hierarchy change.
            Guid? attributeGuid = GetAttributeGuid(task.Object, "ATTRID", uniqueContext);
            if (attributeGuid == null)
            {
                throw new NullReferenceException();
            }
            // The record is written before the origin check, so on a delete the row is recorded
            // and then removed straight away.
            CurrentHierarchyDao.RecordInCurrentHierarchy(connection, task.Object.ObjectId, HierarchyType.OdsAttributeDependants, attributeGuid.Value, task.DistRecordId);
            if (task.EventOrigin == RevisionRecordOrigin.Delete)
            {
                CurrentHierarchyDao.RemoveFromCurrentHierarchy(connection, task.Object.ObjectId);
            }
            else
            {
                // Finds entries in OdsClassAttributes joined through this attribute's
                // OdsAttributeDependants children; each entry's ChildGuid is taken as a class
                // GUID.
                var roots = CurrentHierarchyDao.SelectRootsInOtherHierarchyJoinedByChildren(connection, attributeGuid.Value,
                    HierarchyType.OdsAttributeDependants, HierarchyType.OdsClassAttributes);
                // An attribute linked to two classes gives two derivations, one per class; with no
                // linked classes, no assignments are derived.
                foreach (CurrentHierarchyEntry root in roots)
                {
                    Guid classGuid = root.ChildGuid;
                    EventAssignmentDao.DeriveFromCurrentHierachyOfChildren(connection, task.QueueEntryId, classGuid,
                        HierarchyType.ProjectTypes, HierarchyType.ProjectSpace, HierarchyType.Project);
                }
            }
        }
    }
}
