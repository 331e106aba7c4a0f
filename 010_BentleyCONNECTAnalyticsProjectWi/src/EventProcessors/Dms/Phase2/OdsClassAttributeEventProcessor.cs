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
    /// Provides algorithms for DMS Implementation Phase 2 for dms_odscls_attr table.
    /// </summary>
    internal class OdsClassAttributeEventProcessor
        : DmsPhaseTwoEventProcessorAbc
    {
        /// <summary>
        /// Initializes a new instance of the OdsClassAttributeEventProcessor class.
        /// </summary>
        /// <param name="tableEntry">
        /// The entry in the catalog of hooked ProjectWise tables.
        /// </param>
        /// <param name="privateDataLayer">
        /// An accessor to the private data model that stores the current revision.
        /// </param>
        public OdsClassAttributeEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer)
            : base(tableEntry, privateDataLayer)
        {
        }

        #region Phase 1 Implementation

        /// <summary>
        /// Initiates the capture of a data distribution task on a DMS ODS class attribute instance.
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
            // This class attribute indicator table has two unique ids (CLASSID, ATTRID),
            // and therefore it must be recorded to 2 hierarchies 
            #region Recording to (dependant) env to attribute hierarchy (one-to-many)
            var classUniqueId = GetClassGuid(task.Object, "CLASSID", uniqueContext);
            if (!classUniqueId.HasValue)
            {
                throw new NullReferenceException();
            }

            CurrentHierarchyDao.RecordInCurrentHierarchy(
               connection,
               task.Object.ObjectId,
               HierarchyType.OdsClassAttributes,
               classUniqueId.Value,
               task.DistRecordId);
            #endregion

            #region Recording to attribute to (primary) env hierarchy (one-to-many)
            var attrUniqueId = GetAttributeGuid(task.Object, "ATTRID", uniqueContext);
            if (!attrUniqueId.HasValue)
            {
                throw new NullReferenceException();
            }

            CurrentHierarchyDao.RecordInCurrentHierarchy(
               connection,
               task.Object.ObjectId,
               HierarchyType.OdsAttributeDependants,
               attrUniqueId.Value,
               task.DistRecordId);
            #endregion

            #region If Assignment or Modification, inherit subscription from attribute to dependant env 
            if ((task.EventOrigin == RevisionRecordOrigin.Assignment) ||
                (task.EventOrigin == RevisionRecordOrigin.Modification))
            {
                #region Find dependant envs under the same(primary) attr

                var eventAssignmentDaoEntries = EventAssignmentDao.DeriveFromCurrentHierachyOfChildren(
                    connection,
                    task.QueueEntryId,
                    classUniqueId.Value,
                    HierarchyType.ProjectTypes,
                    HierarchyType.ProjectSpace,
                    HierarchyType.Project);

                #endregion

                #region Queue subscription for each unique env

                foreach (var eventAssignmentDaoEntry in eventAssignmentDaoEntries)
                {
                    SubscriptionInheritanceDao.EnqueueGetReferencedTaskToObject(
                        connection,
                        task.QueueEntryId,
                        HierarchyType.OdsAttributeDependants,
                        attrUniqueId.Value,
                        eventAssignmentDaoEntry.SubscriptionId);
                }

                #endregion
            }
            #endregion

            #region If Deletion, remove from hierarchies 
            if (task.EventOrigin == RevisionRecordOrigin.Delete)
            {
                CurrentHierarchyDao.RemoveFromCurrentHierarchy(
                  connection,
                  task.Object.ObjectId);
            }
            #endregion
        }
        #endregion
        #region Phase 2 Implementation

        /// <summary>
        /// Initiates the processing of a data distribution task wherein a subscription has been introduced.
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
        public override void ProcessSubscriptionChange(
            IScopedConnection connection,
            DistributionTask task,
            Guid uniqueContext,
            ObjectTypeCache objectTypeCache)
        {
            if (task.EventOrigin == RevisionRecordOrigin.SubscriptionChange)
            {
                #region Propagate assignment to env(s) 

                EventAssignmentDao.DeriveFromSubscriptionChangeTask(
                    connection,
                    task.QueueEntryId);
                #endregion

                #region Find and add step for env-related attr

                var eventAttrUniqueId = GetAttributeGuid(task.Object, "ATTRID", uniqueContext);
                if (!eventAttrUniqueId.HasValue)
                {
                    throw new NullReferenceException();
                }
                SubscriptionInheritanceDao.PropagateSubscriptionChangeTaskToAnotherObject(
                   connection,
                   task.QueueEntryId,
                   HierarchyType.OdsAttributeDependants,
                   eventAttrUniqueId.Value);
                #endregion
            }
        }

        #endregion
    }
}
