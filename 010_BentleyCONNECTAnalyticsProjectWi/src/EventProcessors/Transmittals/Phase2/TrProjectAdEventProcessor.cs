/*
 * Tracks project ad records and hands a released ad's subscription over to its owner. On trigger
 * capture, each ad is filed under the shared UnclaimedProjects parent and events are derived for
 * that parent's children in the ad-sink hierarchy. On a ProjectAdReleased subscription change, the
 * ad leaves the hierarchy and its owner project is mapped into the Project hierarchy under the
 * source subscription's root. Any subscription rooted at the owner has its events moved and its
 * root removed. Other changes go to the base class.
 */
using System;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals;
using Bentley.Logging;
using Newtonsoft.Json.Linq;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals.Phase2
{
    /// <summary>
    /// This derives from the general phase-two base, not the transmittals one, so the constructor
    /// takes no subscription hierarchy.
    /// </summary>
    internal class TrProjectAdEventProcessor : Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2.PhaseTwoEventProcessorAbc
    {
		public TrProjectAdEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer) 
            : base(tableEntry, privateDataLayer)
        {}

        public override void ProcessTriggerCapture(IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {
            CurrentHierarchyDao.RecordInCurrentHierarchy(connection, task.Object.ObjectId, HierarchyType.TrProjectAds, TrPhaseTwoEventProcessorAbc.UnclaimedProjects, task.DistRecordId);

            EventAssignmentDao.DeriveFromCurrentHierachyOfChildren(connection, task.QueueEntryId, TrPhaseTwoEventProcessorAbc.UnclaimedProjects, HierarchyType.TrProjectAdSinks, 
				HierarchyType.TrProjectAdSinks);
        }

        public override void ProcessSubscriptionChange(IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)        
		{
			if (task.EventOrigin == TransmittalsRevisionRecordOrigin.ProjectAdReleased)
			{
				// The id is cast to ulong below, so a null id is rejected first with an
				// ArgumentException.
				if (task.SubscriptionId == null)
					throw new ArgumentException("task.SubscriptionId must not be null");

				CurrentHierarchyDao.RemoveFromCurrentHierarchy(connection, task.Object.ObjectId);

				var sourceRootSubscription = SubscriptionDao.GetSubscription(connection, (ulong)task.SubscriptionId);
				if (sourceRootSubscription == null)
					throw new Exception("Subscription not found");


				// OwnerGuid must hold a guid string; a malformed value makes the Guid constructor
				// throw before the owner is mapped or any events are moved.
				var ownerGuid = new Guid((String)task.Object.Record.Content.Data["OwnerGuid"]);
				var distRecEntry = DistributionRecordDao.FindLastEntryByGuid(connection, ownerGuid);
				// This mapping should happen in any case (replica or creation). 
				if (distRecEntry != null)
				{
					CurrentHierarchyDao.RecordInCurrentHierarchy(connection, ownerGuid, HierarchyType.Project, sourceRootSubscription.RootObjectGuid, distRecEntry.DistRecordId);
				}

				// Base hierarchy still stores things from the old owner.
				var targetSubscription = SubscriptionDao.FindSubscription(connection, ownerGuid);
				if (targetSubscription != null)
				{
					// Events are moved first, and only then is the target's root subscription
					// removed.
					EventAssignmentDao.MoveEventsToAnotherSubscription(connection, targetSubscription.RowId, sourceRootSubscription.RowId);
					SubscriptionDao.RemoveRootSubscription(connection, targetSubscription.RowId);
				}
			}
			else
				base.ProcessSubscriptionChange(connection, task, uniqueContext, objectTypeCache);
		}
	}
}
