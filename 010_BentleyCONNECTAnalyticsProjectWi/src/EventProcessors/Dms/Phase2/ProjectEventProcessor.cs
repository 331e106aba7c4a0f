using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.UploadClient;
using System;
using System.Collections.Generic;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2
{
    /// <summary>
    /// Provides algorithms for DMS Implementation Phase 2 for dms_prj and dms_assoc_prj tables.
    /// </summary>
    internal class ProjectEventProcessor
        : DmsPhaseTwoEventProcessorAbc
    {
        #region Fields
        /// <summary>
        /// Bit flag that denotes dms_assoc_prj. It is cleaner to use a flag to determine if the 
        /// processed table is dms_prj or dms_assoc_prj, so we don't need to do string matching
        /// much more than once. We take advantage of the fact that each of dms_assoc_prj.o_flags 
        /// and dms_prj.o_projinfo has an available bit that can differentiate the two.
        /// </summary>
        private const int AssociatedProjectFlag = 4;

        #endregion

        /// <summary>
        /// Initializes a new instance of the ProjectEventProcessor class.
        /// </summary>
        /// <param name="tableEntry">
        /// The entry in the catalog of hooked ProjectWise tables.
        /// </param>
        /// <param name="privateDataLayer">
        /// An accessor to the private data model that stores the current revision.
        /// </param>
        public ProjectEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer)
            : base(tableEntry, privateDataLayer)
        {
            RevisionCaptureDao = privateDataLayer.RevisionCaptureDao;
        }

        /// <summary>
        /// Gets the private data layer accessor associated with the Revision Records.
        /// </summary>
        public IRevisionCaptureDao RevisionCaptureDao { get; private set; }

        #region Shared Helpers
        /// <summary>
        /// Get the primary key of the environment object from the given revision content.
        /// </summary>
        /// <param name="revRecord">
        /// A data distribution task captured by TriggerCapture on the current snapshot.
        /// </param>
        /// <param name="uniqueContext">
        /// Namespace for the primary key of the referenced environent.
        /// </param>
        private Guid? GetEnvGuid(DistributionRecordEntry revRecord, Guid uniqueContext)
        {
            var data = revRecord.Record.Content.Data;
            var environmentId = Convert.ToInt32(data["o_envno"]);
            if (environmentId == 0)
            {
                return null;
            }

            var namespaceOfEnv = HookedTableCollection.Dms["dms_env"].ObjectType;
            var envGuid = UniqueIdentifier.FromNamespaceAndIds(
                uniqueContext,
                namespaceOfEnv,
                environmentId);

            return envGuid;
        }

        /// <summary>
        /// Updates the existence of subscriptions to objects that are multiply owned and inherited.
        /// </summary>
        /// <param name="connection">
        /// A database connection.
        /// </param>
        /// <param name="task">
        /// A data distribution task captured by TriggerCapture on the current snapshot.
        /// </param>
        /// <param name="uniqueContext">
        /// A namespace for GUIDs.
        /// </param>
        private void UpdateSharedObjects(IScopedConnection connection, DistributionTask task, Guid uniqueContext)
        {
            #region If exists, add user event task to subscriptions of user via this project
            var userGuid = GetUserGuid(task.Object, "o_creatorno", uniqueContext);
            if (userGuid.HasValue)
            {
                EventAssignmentDao.IntroduceReferencedObjectToDonorSubscriptions(
                    connection,
                    task.QueueEntryId,
                    HierarchyType.ProjectSpace,
                    HierarchyType.Project,
                    task.Object.ObjectId,
                    HierarchyType.DmsUser,
                    userGuid.Value);
            }

            var updaterGuid = GetUserGuid(task.Object, "o_updaterno", uniqueContext);
            if (updaterGuid.HasValue && !object.Equals(updaterGuid, userGuid)) 
            {
                EventAssignmentDao.IntroduceReferencedObjectToDonorSubscriptions(
                    connection,
                    task.QueueEntryId,
                    HierarchyType.ProjectSpace,
                    HierarchyType.Project,
                    task.Object.ObjectId,
                    HierarchyType.DmsUser,
                    updaterGuid.Value);
            }
            #endregion

            #region If exists, add workflow step task to subscriptions of objects dependent on workflow via user via this project
            var workflowGuid = this.GetWorkflowGuid(task.Object, uniqueContext);
            if (workflowGuid.HasValue)
            {
                // Directly subscribing to literally workflow
                var workFlowAssignments = EventAssignmentDao.IntroduceReferencedObjectToDonorSubscriptions(
                    connection,
                    task.QueueEntryId,
                    HierarchyType.ProjectSpace,
                    HierarchyType.Project,
                    task.Object.ObjectId,
                    HierarchyType.WorkflowDependants,
                    workflowGuid.Value);
                foreach (var workflowSubscription in workFlowAssignments)
                {
                    SubscriptionInheritanceDao.EnqueueGetReferencedTaskToDependants(
                    connection,
                    task.QueueEntryId,
                    HierarchyType.WorkflowDependants,
                    workflowGuid.Value,
                    workflowSubscription.SubscriptionId);
                }
            }
            #endregion

            #region If exists, add class step tasks to subscriptions of objects dependent on class via project
            var projectClassGuid = this.GetClassGuid(task.Object, "o_classid", uniqueContext);
            if (projectClassGuid.HasValue)
            {
                var assignmentEntries = EventAssignmentDao.IntroduceReferencedObjectToDonorSubscriptions(
                    connection,
                    task.QueueEntryId,
                    HierarchyType.ProjectSpace,
                    HierarchyType.Project,
                    task.Object.ObjectId,
                    HierarchyType.OdsClassAttributes,
                    projectClassGuid.Value);
                foreach (var assignmentEntry in assignmentEntries)
                {
                    SubscriptionInheritanceDao.EnqueueGetReferencedTaskToDependants(
                        connection,
                        task.QueueEntryId,
                        HierarchyType.OdsClassAttributes,
                        projectClassGuid.Value,
                        assignmentEntry.SubscriptionId);
                }

                #region If exists, add projectproperty step tasks to subscriptions of objects dependent on projectproperty through this project
                var o_classId = Convert.ToInt32(task.Object.Record.Content.Data["o_classid"]);
                var o_instanceId = Convert.ToInt32(task.Object.Record.Content.Data["o_instanceid"]);
                if (o_instanceId != 0 && o_classId != 0)
                {
                    var collectionName = "ProjectWise.ProjectProperties." + o_classId;
                    var projectPropertiesGuid = UniqueIdentifier.FromNamespaceAndIds(
                        uniqueContext,
                        collectionName,
                        o_instanceId);

                    // Directly subscribing to literally project properties
                    EventAssignmentDao.IntroduceReferencedObjectToDonorSubscriptions(
                        connection,
                        task.QueueEntryId,
                        HierarchyType.ProjectSpace,
                        HierarchyType.Project,
                        task.Object.ObjectId,
                        HierarchyType.ProjectProperties,
                        projectPropertiesGuid);
                }
                #endregion
            }

            #endregion
            #region If exists, add environment step tasks to subscriptions of objects dependent on environment via this project
            var environmentGuid = this.GetEnvGuid(task.Object, uniqueContext);
            if (environmentGuid.HasValue)
            {
                var introduceEntries = EventAssignmentDao.IntroduceReferencedObjectToDonorSubscriptions(
                    connection,
                    task.QueueEntryId,
                    HierarchyType.ProjectSpace,
                    HierarchyType.Project,
                    task.Object.ObjectId,
                    HierarchyType.EnvironmentTabs,
                    environmentGuid.Value);
                foreach (var entry in introduceEntries)
                {
                    SubscriptionInheritanceDao.EnqueueGetReferencedTaskToObject(
                        connection,
                        task.QueueEntryId,
                        HierarchyType.EnvironmentTabs,
                        environmentGuid.Value,
                        entry.SubscriptionId);
                }
            }
            #endregion
        }

        /// <summary>
        /// This is the bulk of the algorithm for TriggerCapture (controls insertions and updates to Phase 2).
        /// </summary>
        /// <param name="connection">
        /// A database connection that is possessed by TriggerCapture currently.
        /// </param>
        /// <param name="task">
        /// A data distribution task captured by TriggerCapture on the current snapshot.
        /// </param>
        /// <param name="uniqueContext">
        /// A namepsace for GUIDs.
        /// </param>
        /// <param name="parentProjGuid">
        /// The primary key of the referenced project object in term of which this project is associated.
        /// </param>
        /// <param name="isAssociated">
        /// Value indicating whether the project object is primary or associated.
        /// </param>
        private void OwnHandleEventAsPrimaryObjectBegin(
            IScopedConnection connection,
            DistributionTask task,
            Guid uniqueContext,
            Guid parentProjGuid,
            bool isAssociated)
        {
            bool hasLink;
            var projSpaceGuid = Guid.Empty;

            #region Perform Recording and Maintenance Steps
            if (isAssociated)
            {
                #region This is an associated (LNK) project, so we find out its parent
                projSpaceGuid = GetProjSpaceRefObjectGuid(task.Object.ObjectId, uniqueContext);

                // Record it, which ensures a consistent state of records
                var updateProjSpaceResult = CurrentHierarchyDao.RecordInCurrentHierarchy(
                    connection,
                    task.Object.ObjectId,
                    HierarchyType.ProjectSpace,
                    projSpaceGuid,
                    task.DistRecordId);

                hasLink = !updateProjSpaceResult.WasInserted;
                #endregion
            }
            else
            {
                #region This is a primary  (PRJ) project-- Find out if we previously assumed it had a Space parent
                var match = CurrentHierarchyDao.SelectEntry(
                    connection,
                    task.Object.ObjectId,
                    HierarchyType.ProjectSpace);

                hasLink = (match != null) && (match.ParentGuid != Guid.Empty);
                if (hasLink)
                {
                    projSpaceGuid = match.ParentGuid;
                }
                #endregion
            }

            if (hasLink == isAssociated)
            {
                #region The guess of whether the instance was LNK or PRJ was wrong, but maintenance was handled above by the hierarchy manager
                HandleEventAsPrimaryObjectBegin(
                    connection,
                    task,
                    HierarchyType.ProjectSpace,
                    HierarchyType.Project,
                    parentProjGuid);
                #endregion
            }
            else
            {
                #region The guess of whether the instance was LNK or PRJ was correct

                if (!isAssociated)
                {
                    #region Remove the project space to project link if this is a primary PRJ
                    CurrentHierarchyDao.RemoveEntryFromCurrentHierarchy(
                       connection,
                       task.Object.ObjectId,
                       HierarchyType.ProjectSpace);
                    #endregion
                }

                #region Update the parent project to the proper value for PRJ and LNK
                var updateProjResult = CurrentHierarchyDao.RecordInCurrentHierarchy(
                 connection,
                 task.Object.ObjectId,
                 HierarchyType.Project,
                 parentProjGuid,
                 task.DistRecordId);
                #endregion

                if (updateProjResult.WasUpdated)
                {
                    #region This is an object edit, so reflect subscription and assignment changes
                    var previousParentProjGuid = updateProjResult.PreviousValue.Value;
                    SubscriptionInheritanceDao.EnqueueSubscriptionChangeTasksFromParentAndSubscriptionLinkChange(
                        connection,
                        task.QueueEntryId,
                        HierarchyType.ProjectSpace,
                        isAssociated,
                        projSpaceGuid,
                        HierarchyType.Project,
                        previousParentProjGuid,
                        parentProjGuid);
                    #region Reflect unaffected bits of projecty edits
                    EventAssignmentDao.DeriveFromUnaffectedCurrentHierachy(
                        connection,
                        task.QueueEntryId,
                        HierarchyType.ProjectSpace,
                        isAssociated,
                        projSpaceGuid,
                        HierarchyType.Project,
                        previousParentProjGuid,
                        parentProjGuid);
                    #endregion
                    #endregion
                }
                else
                {
                    #region This is a new edge in a hierarchy between two projects.
                    SubscriptionInheritanceDao.EnqueueSubscriptionChangeTasksFromSubscriptionLinkChange(
                        connection,
                        task.QueueEntryId,
                        task.Object.ObjectId,
                        HierarchyType.ProjectSpace,
                        isAssociated,
                        projSpaceGuid,
                        HierarchyType.Project);
                    #region Derive assignments from current to unaffected bits of project hierarchy and project space hierarchy
                    EventAssignmentDao.DeriveFromUnaffectedCurrentHierachyWhenLnkChanges(
                    connection,
                    task.QueueEntryId,
                    task.Object.ObjectId,
                    HierarchyType.ProjectSpace,
                    HierarchyType.Project);
                    #endregion
                    #endregion
                }

            #endregion
            }
            #endregion
        }
        #endregion

        #region Phase 1 Implementation
        /// <summary>
        /// Initiates the capture of a data distribution task on a dms_prj or dms_assoc_project table.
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
            #region Recording and Querying Detail Extraction
            var distrecord = task.Object.Record;
            var datum = distrecord.Content.Data;

            #region Determine the type of project this task describes, and its parent if it is associated with one
            // The parent type is literally the parent-doer and not recursively resolved
            object pprjGuid = datum["o_pprjguid"];
            Guid? parentProjGuid = (pprjGuid == null) ? (Guid?)null : new Guid((string)pprjGuid);

            // There are two tables that include project-like objects: dms_assoc_prj and dms_prj.
            // For now, the distinction is signalled by the o_flags column in dms_asstoc_prj
            // While dms_prj currently has no parent-project entry and no o_flags entry.
            var previousStatus = Convert.ToInt32(datum["o_flags"]);
            var isAssociated = ((previousStatus & AssociatedProjectFlag) != 0);

            // Find out if this is a associated (LNK) or top-level (PRJ) project,
            // If it is LNK, we see if we can find a recorded project-space parent for it in the hierarchy manager,
            // but if it is a PRJ, then remove any links that may have been found erroneously
            OwnHandleEventAsPrimaryObjectBegin(
                connection, 
                task, 
                uniqueContext, 
                parentProjGuid ?? Guid.Empty, 
                isAssociated);
            #endregion

            #region Record in the class hierarchy manager so the object join may be performed

            var projectClassGuid = GetClassGuid(task.Object, "o_classid", uniqueContext);
            if (projectClassGuid.HasValue)
            {
                CurrentHierarchyDao.RecordInCurrentHierarchy(
                    connection,
                    task.Object.ObjectId,
                    HierarchyType.ProjectTypes,
                    projectClassGuid.Value,
                    task.DistRecordId);
                var o_classId = Convert.ToInt32(task.Object.Record.Content.Data["o_classid"]);
                var o_instanceId = Convert.ToInt32(task.Object.Record.Content.Data["o_instanceid"]);
                if (o_instanceId != 0 && o_classId != 0)
                {
                    var collectionName = "ProjectWise.ProjectProperties." + o_classId;
                    var projectPropertiesGuid = UniqueIdentifier.FromNamespaceAndIds(
                        uniqueContext,
                        collectionName,
                        o_instanceId);
                    CurrentHierarchyDao.RecordInCurrentHierarchy(
                        connection,
                        task.Object.ObjectId,
                        HierarchyType.ProjectProperties,
                        projectPropertiesGuid,
                        task.DistRecordId);
                }
            }
            #endregion

            #region Record in the environment hierarchy manager so the object join may be performed
            var environmentGuid = GetEnvGuid(task.Object, uniqueContext);
            if (environmentGuid.HasValue)
            {
                CurrentHierarchyDao.RecordInCurrentHierarchy(
                    connection,
                    task.Object.ObjectId,
                    HierarchyType.ProjectEnvironments,
                    environmentGuid.Value,
                    task.DistRecordId);
            }
            #endregion

            #region This is an dependent-side effect-- Update the subscriptions for various objects multiply-owned and inherited

            UpdateSharedObjects(connection, task, uniqueContext);

            #endregion

            HandleEventAsPrimaryObjectEnd(connection, task);

            #endregion
        }

        #endregion

        #region Phase 2 Implementation
        public override void ProcessSubscriptionChange(
            IScopedConnection connection,
            DistributionTask task,
            Guid uniqueContext,
            ObjectTypeCache objectTypeCache)
        {
            // Call the base method first to insert new assignment tasks.
            base.ProcessSubscriptionChange(
                connection,
                task,
                uniqueContext,
                objectTypeCache);

            #region Queue subscription changes to the project and its dependents
            SubscriptionInheritanceDao.PropagateSubscriptionChangeTaskToDependants(
                connection,
                task.QueueEntryId,
                HierarchyType.Project,
                task.Object.ObjectId);
            #endregion
            UpdateSharedObjects(connection, task, uniqueContext);
        }
        #endregion
    }
}
