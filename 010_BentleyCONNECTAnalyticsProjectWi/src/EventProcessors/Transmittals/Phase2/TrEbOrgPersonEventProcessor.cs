using System;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.Logging;
using Newtonsoft.Json.Linq;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals.Phase2
{
    /// <summary>
    /// The secondary event processors handle the rock objects
    /// </summary>
    internal class TrEbOrgPersonEventProcessor : TrPhaseTwoEventProcessorAbc
    {

        public TrEbOrgPersonEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer, HierarchyType subscriptionHierarchy)
            : base(tableEntry, privateDataLayer, subscriptionHierarchy)
        {
        }

        protected Guid GetPersonGuid(DistributionRecordEntry revRecord, Guid uniqueContext, string columnName)
        {
            int personId = Convert.ToInt32(revRecord.Record.Content.Data[columnName]);
            string prefix = HookedTableCollection.Tms["persons"].ObjectType;
            return UniqueIdentifier.FromNamespaceAndIds(uniqueContext, prefix, personId);
        }

        protected Guid GetOrganisationGuid(DistributionRecordEntry revRecord, Guid uniqueContext, string columnName)
        {
            int personId = Convert.ToInt32(revRecord.Record.Content.Data["organisation_id"]);
            string prefix = HookedTableCollection.Tms["organisations"].ObjectType;
            return UniqueIdentifier.FromNamespaceAndIds(uniqueContext, prefix, personId);
        }

        public override void ProcessTriggerCapture(IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {
            // fetch the person guid from this link record
            Guid personGuid = GetPersonGuid(task.Object, uniqueContext, "person_id");

            CurrentHierarchyDao.RecordInCurrentHierarchy(connection, task.Object.ObjectId, HierarchyType.TrEbPersonOrgs, personGuid, task.DistRecordId);

            // fetch the org guid from this link record
            Guid orgGuid = GetOrganisationGuid(task.Object, uniqueContext, "organisation_id");

            CurrentHierarchyDao.RecordInCurrentHierarchy(connection, task.Object.ObjectId, HierarchyType.TrEbOrgPersons, orgGuid, task.DistRecordId);

            // we have to know the person guid...
            // find all subscriptions where we have an event existing from the upstream, we introduce new events for them, so replace the missing upstream.
            //it has to ne introduced to all downstreams, and de-eventified on the left side of subscription
            var anDistributions = SubscriptionHierarchy == HierarchyType.Project
                ? EventAssignmentDao.DeriveFromCurrentHierachyOfDescendants(connection, task.QueueEntryId, personGuid,
                    HierarchyType.TrEbPersonDependants, HierarchyType.Project)
                : EventAssignmentDao.DeriveFromCurrentHierachyOfDescendants(connection, task.QueueEntryId, personGuid,
                    HierarchyType.TrEbPersonDependants, SubscriptionHierarchy, HierarchyType.Project);

            foreach (var an in anDistributions)
            {
                SubscriptionInheritanceDao.EnqueueGetReferencedTaskToObject(connection, task.QueueEntryId, HierarchyType.TrEbOrgs,
                    orgGuid, an.SubscriptionId);
            }

            // when the parent object gets deleted, remove it from the current hierarchy, and spread the deletion event everywhere

            if (task.EventOrigin == RevisionRecordOrigin.Deleted)
                CurrentHierarchyDao.RemoveFromCurrentHierarchy(connection, task.Object.ObjectId);
        }


        // ReSharper disable once RedundantOverridenMember
        public override void ProcessSubscriptionChange(IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {
            base.ProcessSubscriptionChange(connection, task, uniqueContext, objectTypeCache);

            // the direction is reversed, 
            // give all distribution records under the task's overall base object to P(1)
            // find all subscriptions where we have an event existing from P(1), we introduce new events for them, so replace the missing upstream.
            // it has to ne introduced to all downstreams, and de-eventified on the left side of subscription

            Guid orgGuid = GetOrganisationGuid(task.Object, uniqueContext, "organisation_id");

            SubscriptionInheritanceDao.PropagateSubscriptionChangeTaskToAnotherObject(connection, task.QueueEntryId,
                HierarchyType.TrEbOrgs, orgGuid);
        }
    }
}
