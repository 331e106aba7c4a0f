/*
 * Processes phase-two events for environment rows. On a trigger capture, a delete only removes the
 * row from the current hierarchy. Any other event records the row under its environment tab, and
 * attribute events also derive project-space and project assignments from the row's children under
 * ProjectEnvironments. On a subscription change, only permission events are handled: they are
 * passed on to the tab's columns.
 */
using System;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2
{
    class EnvironmentEventProcessor : DmsPhaseTwoEventProcessorAbc
    {
        public EnvironmentEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer)
            : base(tableEntry, privateDataLayer)
        {
        }

        public override void ProcessTriggerCapture(DataLayer.Connection.IScopedConnection connection, DataLayer.Dto.DistributionTask task, System.Guid uniqueContext, EventProcessors.Phase1.ObjectTypeCache objectTypeCache)
        {
            if (task.EventOrigin == RevisionRecordOrigin.Delete)
            {
                CurrentHierarchyDao.RemoveFromCurrentHierarchy(connection, task.Object.ObjectId);
            }
            else
            {
                // The tab GUID is resolved from o_tabno; an unresolved tab stops the task with an
                // exception instead of recording a hierarchy entry without a parent.
                Guid? environmentTabGuid = GetTableGuid(task.Object, "o_tabno", uniqueContext);
                if (environmentTabGuid == null)
                {
                    throw new NullReferenceException();
                }
                CurrentHierarchyDao.RecordInCurrentHierarchy(connection, task.Object.ObjectId, HierarchyType.EnvironmentTabs, environmentTabGuid.Value, task.DistRecordId);
                // Only attribute-origin events re-derive assignments; other non-delete origins
                // just refresh the hierarchy record.
                if (task.EventOrigin == RevisionRecordOrigin.Attributes)
                {
                    EventAssignmentDao.DeriveFromCurrentHierachyOfChildren(connection, task.QueueEntryId, task.Object.ObjectId,
                        HierarchyType.ProjectEnvironments, HierarchyType.ProjectSpace, HierarchyType.Project);
                }
            }
        }

        /// <summary>
        /// Events whose origin is not Permissions are ignored here.
        /// </summary>
        public override void ProcessSubscriptionChange(DataLayer.Connection.IScopedConnection connection, DataLayer.Dto.DistributionTask task, System.Guid uniqueContext, EventProcessors.Phase1.ObjectTypeCache objectTypeCache)
        {
            if (task.EventOrigin == RevisionRecordOrigin.Permissions)
            {
                Guid? environmentTabGuid = GetTableGuid(task.Object, "o_tabno", uniqueContext);
                if (environmentTabGuid == null)
                {
                    throw new NullReferenceException();
                }
                // The change is passed to the TabColumns hierarchy keyed by the tab GUID, so
                // columns of this environment's tab receive it.
                SubscriptionInheritanceDao.PropagateSubscriptionChangeTaskToAnotherObject(connection, task.QueueEntryId, HierarchyType.TabColumns, environmentTabGuid.Value);
            }
        }
    }
}
