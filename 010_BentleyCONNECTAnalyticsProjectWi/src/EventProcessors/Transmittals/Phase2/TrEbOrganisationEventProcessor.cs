/*
 * Handles eb organisation objects, which are recorded as roots with an empty parent in TrEbOrgs.
 * For trigger and propagation events it finds the persons linked to the organisation through
 * person assignments. For each such person it re-derives event assignments across the person's
 * descendants in TrEbPersonDependants. Reconciliation and deletion events remove the
 * organisation's link.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Linq;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals.Phase2
{
    internal class TrEbOrganisationEventProcessor : TrPhaseTwoEventProcessorAbc
    {
        public TrEbOrganisationEventProcessor (HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer, HierarchyType subscriptionHierarchy)
            : base (tableEntry, privateDataLayer, subscriptionHierarchy)
        {
        }

        public override void ProcessTriggerCapture (IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {
            // Guid.Empty makes every organisation a root in TrEbOrgs.
            CurrentHierarchyDao.RecordInCurrentHierarchy (connection, task.Object.ObjectId, HierarchyType.TrEbOrgs, Guid.Empty, task.DistRecordId);

            // Look for an association and trigger distributions of folders under the associated sources
            if (task.EventOrigin == RevisionRecordOrigin.Trigger || task.EventOrigin == RevisionRecordOrigin.Propagation)
            {
                // 1. Select all person assignments from org dependants
                // 2. Select the person_id from the person assignment
                var childPersonAssignments = CurrentHierarchyDao.SelectChildren (connection, task.Object.ObjectId, HierarchyType.TrEbOrgPersons);
                // Each child assignment is looked up in TrEbPersonOrgs, and assignments with no
                // entry there are skipped. The parent guid of each entry is taken as the person.
                // The HashSet removes duplicates, so if two assignments point to the same person,
                // that person is derived only once.
                var childPersonIds = new HashSet<Guid> (childPersonAssignments
                                     .Select (c => CurrentHierarchyDao.SelectEntry (connection, c.ChildGuid, HierarchyType.TrEbPersonOrgs))
                                     .Where (e => e != null)
                                     .Select (e => e.ParentGuid));
                foreach (var id in childPersonIds)
                {
                    // At Project level only that level is passed. Otherwise Project follows the
                    // configured level.
                    if (SubscriptionHierarchy == HierarchyType.Project)
                    {
                        EventAssignmentDao.DeriveFromCurrentHierachyOfDescendants (connection, task.QueueEntryId, id, HierarchyType.TrEbPersonDependants, HierarchyType.Project);
                    }
                    else
                    {
                        EventAssignmentDao.DeriveFromCurrentHierachyOfDescendants (connection, task.QueueEntryId, id, HierarchyType.TrEbPersonDependants, SubscriptionHierarchy, HierarchyType.Project);
                    }
                }
            }
            
            // Unlike the other processors here, Deleted events also remove the link, not only
            // reconciliation events.
            if (task.EventOrigin == RevisionRecordOrigin.Reconciliation || task.EventOrigin == RevisionRecordOrigin.Deleted)
            {
                CurrentHierarchyDao.RemoveFromCurrentHierarchy (connection, task.Object.ObjectId);
            }
        }
    }
}
