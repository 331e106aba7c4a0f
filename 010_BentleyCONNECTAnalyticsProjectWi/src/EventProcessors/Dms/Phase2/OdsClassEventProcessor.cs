using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.UploadClient;
using System;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2
{
    /// <summary>
    /// Provides algorithms for DMS Implementation Phase 2 for dms_ods_class table.
    /// </summary>
    internal class OdsClassEventProcessor
        : DmsPhaseTwoEventProcessorAbc
    {
        /// <summary>
        /// Initializes a new instance of the OdsClassEventProcessor class.
        /// </summary>
        /// <param name="tableEntry">
        /// The entry in the catalog of hooked ProjectWise tables.
        /// </param>
        /// <param name="privateDataLayer">
        /// An accessor to the private data model that stores the current revision.
        /// </param>
        public OdsClassEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer)
            : base(tableEntry, privateDataLayer)
        {
        }

        #region Phase 1 Implementation

        /// <summary>
        /// Initiates the capture of a data distribution task on a DMS ODS class instance.
        /// </summary>
        /// <param name="connection">
        /// An open connection by which the task can be processed.
        /// </param>
        /// <param name="task">
        /// A synopsis of the object and the snapshot in which the object has been modified.
        /// </param>
        /// <param name="objectTypeCache">
        /// A cache of the various object types this module distributes.
        /// </param>
        /// <param name="uniqueContext">
        /// A unique GUIS namespace assigned per datasource.
        /// </param>
        public override void ProcessTriggerCapture(
            IScopedConnection connection,
            DistributionTask task,
            Guid uniqueContext,
            ObjectTypeCache objectTypeCache)
        {
            #region If a new class is added, inserted or updated, update hierarchy and assign new subscriptions
            if (task.EventOrigin != RevisionRecordOrigin.Delete)
            {
                CurrentHierarchyDao.RecordInCurrentHierarchy(
                    connection,
                    task.Object.ObjectId,
                    HierarchyType.OdsClassAttributes,
                    Guid.Empty,
                    task.DistRecordId);

                #region If Assignment, Directly assign object to its primary-dependent environments

                if (task.EventOrigin == RevisionRecordOrigin.Assignment)
                {
                    EventAssignmentDao.DeriveFromCurrentHierachyOfChildren(
                        connection,
                        task.QueueEntryId,
                        task.Object.ObjectId,
                        HierarchyType.ProjectTypes,
                        HierarchyType.ProjectSpace,
                        HierarchyType.Project);
                }


                #endregion
            }
            #endregion
            #region Else if a class is removed remove the other records from the hierarchy
            else
            {
                CurrentHierarchyDao.RemoveFromCurrentHierarchy(
                    connection,
                    task.Object.ObjectId);
            }
            #endregion
        }

        #endregion

    }
}
