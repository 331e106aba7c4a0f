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
    /// Provides algorithms for DMS Implementation Phase 2 for dms_odsattr table.
    /// </summary>
    internal class OdsAttributeEventProcessor
        : DmsPhaseTwoEventProcessorAbc
    {
        /// <summary>
        /// Initializes a new instance of the OdsAttributeEventProcessor class.
        /// </summary>
        /// <param name="tableEntry">
        /// The entry in the catalog of hooked ProjectWise tables.
        /// </param>
        /// <param name="privateDataLayer">
        /// An accessor to the private data model that stores the current revision.
        /// </param>
        public OdsAttributeEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer)
            : base(tableEntry, privateDataLayer)
        {
        }

        #region Phase 1 Implementation

        /// <summary>
        /// Initiates the capture of a data distribution task on a DMS ODS attribute instance.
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
            #region If not delete
            if (task.EventOrigin != RevisionRecordOrigin.Delete)
            {
                #region Record in OdsAttrDependants hierarchy

                CurrentHierarchyDao.RecordInCurrentHierarchy(
                    connection,
                    task.Object.ObjectId,
                    HierarchyType.OdsAttributeDependants,
                    Guid.Empty,
                    task.DistRecordId);

                #endregion

                #region If Assignment, directly assign object to its primary-dependent environments

                if (task.EventOrigin == RevisionRecordOrigin.Assignment)
                {
                    #region Find primary-dependent environments

                    var dependantEnvEntries = CurrentHierarchyDao.SelectRootsInOtherHierarchyJoinedByChildren(
                        connection,
                        task.Object.ObjectId,
                        HierarchyType.OdsAttributeDependants,
                        HierarchyType.OdsClassAttributes);

                    #endregion
                    foreach (var entry in dependantEnvEntries)
                    {
                        var envGuid = entry.ChildGuid;

                        #region Directly assign object to its subscriptions inherited from primary-dependent environments

                        EventAssignmentDao.DeriveFromCurrentHierachyOfChildren(
                            connection,
                            task.QueueEntryId,
                            envGuid,
                            HierarchyType.ProjectTypes,
                            HierarchyType.ProjectSpace,
                            HierarchyType.Project);

                        #endregion
                    }
                }

                #endregion
            }
            #endregion
            #region If delete

            else
            {
                #region Remove Object From Current Hierarchy

                CurrentHierarchyDao.RemoveFromCurrentHierarchy(
                    connection,
                    task.Object.ObjectId);
                #endregion
            }
            #endregion
        }

        #endregion

        #region Phase 2 Implementation

        /// <summary>
        /// Initiates the processing of a data distribution task wherein a subscription to this object has been introduced.
        /// </summary>
        /// <param name="connection">
        /// An open connection by which the task can be processed.
        /// </param>
        /// <param name="task">
        /// A task by which the changed subscription is to be detected.
        /// </param>
        /// <param name="objectTypeCache">
        /// A cache of the various object types this module distributes.
        /// </param>
        /// <param name="uniqueContext">
        /// A unique GUIS namespace assigned per datasource.
        /// </param>
        public override void ProcessSubscriptionChange(
            IScopedConnection connection,
            DistributionTask task,
            Guid uniqueContext,
            ObjectTypeCache objectTypeCache)
        {
            if (task.EventOrigin == RevisionRecordOrigin.SubscriptionChange)
            {
                #region Propagate object to the primary and dependent envinroments

                EventAssignmentDao.DeriveFromSubscriptionChangeTaskOntoSelfAndChildren(
                    connection,
                    task.QueueEntryId,
                    task.Object.ObjectId,
                    HierarchyType.OdsAttributeDependants);

                #endregion
            }
        }

        #endregion
    }
}
