/*
 * Keeps the current hierarchy in step with table-column rows. On any origin other than Delete, it
 * records the column under its parent table, found through the row's o_tabno field. For insertions
 * and modifications it then re-derives event assignments from each environment tab of that table,
 * up through environments, project space and project. On Delete it only removes the column's
 * hierarchy entry.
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
    class ColumnsEventProcessor : DmsPhaseTwoEventProcessorAbc {

        public ColumnsEventProcessor (HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer) : base(tableEntry, privateDataLayer) {
        }

        public override void ProcessTriggerCapture (IScopedConnection connection, DistributionTask task,Guid uniqueContext, ObjectTypeCache objectTypeCache) {
            if(task.EventOrigin!=RevisionRecordOrigin.Delete) {
                // The parent table GUID is resolved from the o_tabno value of the row within this
                // capture's uniqueContext.
                var parGuid = GetTableGuid(task.Object, "o_tabno",uniqueContext);
                if(!parGuid.HasValue) {
                    // Without a parent GUID the column cannot be placed in the hierarchy, so the
                    // capture stops with an exception before anything is written.
                    throw new NullReferenceException();
                }
                this.CurrentHierarchyDao.RecordInCurrentHierarchy(connection, task.Object.ObjectId, HierarchyType.TabColumns, parGuid.Value, task.DistRecordId);
                // Origins other than Modification and Insertion, such as Synthetic, still get the
                // hierarchy record above but skip re-deriving assignments.
                if(task.EventOrigin==RevisionRecordOrigin.Modification || task.EventOrigin == RevisionRecordOrigin.Insertion) {

                    // Children of the parent table under EnvironmentTabs give the environment-tab
                    // GUIDs from which each upward derivation starts.
                    var child = this.CurrentHierarchyDao.SelectChildren(connection, parGuid.Value, HierarchyType.EnvironmentTabs);
                    foreach(var c in child) {
                        var envTabGuid = c.ChildGuid;
                        this.EventAssignmentDao.DeriveFromCurrentHierachyOfChildren(connection, task.QueueEntryId, envTabGuid, HierarchyType.ProjectEnvironments, HierarchyType.ProjectSpace, HierarchyType.Project);
                    }
                }
            }
            else {
                this.CurrentHierarchyDao.RemoveFromCurrentHierarchy(connection, task.Object.ObjectId);
            }
        }
    }
}
