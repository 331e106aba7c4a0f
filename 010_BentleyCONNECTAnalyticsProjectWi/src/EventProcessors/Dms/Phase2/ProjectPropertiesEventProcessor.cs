using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2;
using Bentley.CONNECT.Analytics.UploadClient;
using System;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2
{
    /// <summary>
    /// Provides algorithms for DMS Implementation Phase 2 for dms_ClassName table.
    /// </summary>
    internal class ProjectPropertiesEventProcessor
        : PhaseTwoEventProcessorAbc
    {
        /// <summary>
        /// Initializes a new instance of the ProjectPropertiesEventProcessor class.
        /// </summary>
        /// <param name="tableEntry">
        /// The entry in the catalog of hooked ProjectWise tables.
        /// </param>
        /// <param name="privateDataLayer">
        /// An accessor to the private data model that stores the current revision.
        /// </param>
        public ProjectPropertiesEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer)
            : base(tableEntry, privateDataLayer)
        {
            RevisionCaptureDao = privateDataLayer.RevisionCaptureDao;
        }

        /// <summary>
        /// Gets the private data layer accessor associated with the Revision Records.
        /// </summary>
        public IRevisionCaptureDao RevisionCaptureDao { get; private set; }

        #region Phase 1 Implementation
        /// <summary>
        /// Initiates the capture of a data distribution task on a project properties instance.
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
            #region If a new project property is inserted updated or deleted update the hierarchy of the project properties and project ids. 
            //          Depending on the event origin modify the assignments of this event based on what occured.
            #region If an insert or update was done, update the project property hierarchy with the new ObjectID or inset the new entry.
            if (task.EventOrigin != RevisionRecordOrigin.Delete)
            {
                CurrentHierarchyDao.RecordInCurrentHierarchy(
                    connection,
                    task.Object.ObjectId,
                    HierarchyType.ProjectProperties,
                    Guid.Empty,
                    task.DistRecordId);
            }
            #endregion
            #region If a deletion was done, Remove the object from the hierarchy.
            else
            {
                CurrentHierarchyDao.RemoveFromCurrentHierarchy(
                    connection,
                    task.Object.ObjectId);
            }
            #endregion
            #region if the event was not a Modification, Update the assignments to any objects in the project properties hierarchy.
            if (task.EventOrigin != RevisionRecordOrigin.Modification)
            {
                EventAssignmentDao.DeriveFromCurrentHierachyOfChildren(
                connection,
                task.QueueEntryId,
                task.Object.ObjectId,
                HierarchyType.ProjectProperties,
                HierarchyType.ProjectSpace,
                HierarchyType.Project);
            }
            #endregion
            #endregion
        }

        #endregion
    }
}
