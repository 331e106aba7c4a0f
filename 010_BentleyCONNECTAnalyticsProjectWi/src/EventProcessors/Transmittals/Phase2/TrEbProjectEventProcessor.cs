using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.Logging;
using System;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals.Phase2
{
	/// <summary>
	/// The secondary event processors handle the rock objects
	/// </summary>
	internal class TrEbProjectEventProcessor : TrPhaseTwoEventProcessorAbc
	{

		public TrEbProjectEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer, HierarchyType subscriptionHierarchy)
			: base(tableEntry, privateDataLayer, subscriptionHierarchy)
		{
		}

		public override void ProcessTriggerCapture(IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
		{
			CurrentHierarchyDao.RecordInCurrentHierarchy(connection, task.Object.ObjectId, HierarchyType.TrEbProjects, Guid.Empty, task.DistRecordId);

			// we don't have to know the ebproject guid, because we are adding events only: additions, deletions, and when the project was created (CLN-2133)
			// find all subscriptions where we have an event existing from the upstream, we introduce new events for them, so replace the missing upstream.
			// it has to ne introduced to all downstreams, and de-eventified on the left side of subscription
			if (task.EventOrigin == RevisionRecordOrigin.Created || task.EventOrigin == RevisionRecordOrigin.Deleted || task.EventOrigin == RevisionRecordOrigin.Modified)
			{
				if (SubscriptionHierarchy == HierarchyType.Project)
					EventAssignmentDao.DeriveFromCurrentHierachyOfChildren(connection, task.QueueEntryId, task.Object.ObjectId,
						HierarchyType.TrEbProjects, HierarchyType.Project);
                else
				EventAssignmentDao.DeriveFromCurrentHierachyOfChildren(connection, task.QueueEntryId, task.Object.ObjectId,
					HierarchyType.TrEbProjects, SubscriptionHierarchy, HierarchyType.Project);
            }


		    // when the parent object gets deleted, remove it from the current hierarchy, and spread the deletion event everywhere
			if (task.EventOrigin == RevisionRecordOrigin.Deleted)
			{
				CurrentHierarchyDao.RemoveFromCurrentHierarchy(connection, task.Object.ObjectId);
			}
		}


		// ReSharper disable once RedundantOverridenMember
		public override void ProcessSubscriptionChange(IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
		{
			base.ProcessSubscriptionChange(connection, task, uniqueContext, objectTypeCache);

		    // the direction is reversed, 
		    // give all distribution records under the task's overall base object to P(1)
		    // find all subscriptions where we have an event existing from P(1), we introduce new events for them, so replace the missing upstream.
		    // it has to ne introduced to all downstreams, and de-eventified on the left side of subscription
		    SubscriptionInheritanceDao.PropagateSubscriptionChangeTaskToDependants(connection, task.QueueEntryId,
		        HierarchyType.TrEbProjectIssues, task.Object.ObjectId);
		}
	}
}
