/*
 * Handles account objects that point to a person. The person id is read from the record's
 * person_uri field, and a guid is then computed from the unique context, the persons table object
 * type and that id. On trigger capture the account is linked under that person guid in
 * TrEbPersonDependants. For trigger and propagation events, event assignments are then re-derived
 * from the children. Reconciliation events remove the link again. A subscription change runs the
 * base handling and then passes the change on to the person guid.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Text.RegularExpressions;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals.Phase2
{
    internal class TrAccountEventProcessor : TrPhaseTwoEventProcessorAbc
    {
        public TrAccountEventProcessor (HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer, HierarchyType subscriptionHierarchy)
            : base (tableEntry, privateDataLayer, subscriptionHierarchy)
        {
        }
        
        private int ExtractPersonId (DistributionRecordEntry revRecord)
        {
            // Assumes Data is a string-keyed dictionary holding a string under person_uri. A
            // missing key or a value that is not a string throws before the regex runs.
            string personUri = (string)((IDictionary<string, object>)revRecord.Record.Content.Data)["person_uri"];

            Regex expr = new Regex (@"(?:^eb://0+/4/)(.*)(?:$)");
            var match = expr.Match (personUri);
            if (!match.Success) throw new Exception ("Wrong person uri");
            // Int32.Parse throws if the captured text is empty, is not a number, or does not fit
            // in an int.
            return Int32.Parse (match.Groups[1].Value);
        }
        
        private Guid GetPersonGuid (DistributionRecordEntry revRecord, Guid uniqueContext)
        {
            int personId = ExtractPersonId (revRecord);

            // compute the account guid from the uri
            string personTableName = HookedTableCollection.Tms["persons"].ObjectType;
            // The guid is built from the context, the persons table's object type and the numeric
            // id, not from the URI text itself.
            return UniqueIdentifier.FromNamespaceAndIds (uniqueContext, personTableName, personId);
        }

        public override void ProcessTriggerCapture (IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {
            Guid personGuid = GetPersonGuid (task.Object, uniqueContext);
            CurrentHierarchyDao.RecordInCurrentHierarchy (connection, task.Object.ObjectId, HierarchyType.TrEbPersonDependants, personGuid, task.DistRecordId);
            
            // If primary person has changed, the transmittals they produced before are now assigned to a different person, and their folder distrbutions
            // may change because of that
            if (task.EventOrigin == RevisionRecordOrigin.Trigger || task.EventOrigin == RevisionRecordOrigin.Propagation)
            {
                // Outside Project-level subscriptions, Project is passed as an extra level after
                // the configured one.
                if (SubscriptionHierarchy != HierarchyType.Project)
                {
                    EventAssignmentDao.DeriveFromCurrentHierachyOfChildren (connection, task.QueueEntryId, task.Object.ObjectId, HierarchyType.TrEbPersonDependants, SubscriptionHierarchy, HierarchyType.Project);
                }
                else
                {
                    EventAssignmentDao.DeriveFromCurrentHierachyOfChildren (connection, task.QueueEntryId, task.Object.ObjectId, HierarchyType.TrEbPersonDependants, SubscriptionHierarchy);
                }
            }
            
            // If persons assignment are removed, the corresponding record need to be removed, too
            if (task.EventOrigin == RevisionRecordOrigin.Reconciliation)
            {
                CurrentHierarchyDao.RemoveFromCurrentHierarchy (connection, task.Object.ObjectId);
            }
        }
        
        public override void ProcessSubscriptionChange (IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {
            base.ProcessSubscriptionChange (connection, task, uniqueContext, objectTypeCache);

            Guid personGuid = GetPersonGuid (task.Object, uniqueContext);
            // The change is sent to the person guid rather than to this account, so that objects
            // hanging under the person are reached.
            SubscriptionInheritanceDao.PropagateSubscriptionChangeTaskToAnotherObject (connection, task.QueueEntryId, HierarchyType.TrEbPersonDependants, personGuid);
        }
    }
}
