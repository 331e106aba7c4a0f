/*
 * Handles source repository objects, with TrPhaseTwoEventProcessorAbc.UnclaimedProjects acting as
 * a special sentinel repository. On trigger capture, an ordinary repository is linked under the
 * sentinel in TrProjectAdSinks. When the event comes from the source, the repository also gets an
 * enabled subscription to itself. The sentinel itself is recorded with an empty parent in both
 * TrProjectAdSinks and TrProjectAds. Subscription changes are only acted on for the sentinel.
 * Activation enables the subscription and queues a referenced-object task aimed at the sentinel.
 */
using System;
using System.IO;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals.Phase2
{
    internal class SourceRepositoryEventProcessor : PhaseTwoEventProcessorAbc
    {
        public SourceRepositoryEventProcessor (HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer)
            : base (tableEntry, privateDataLayer)
        {
        }

        public override void ProcessTriggerCapture (IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {
            if (task.Object.ObjectId != TrPhaseTwoEventProcessorAbc.UnclaimedProjects)
            {
                // Every ordinary repository gets the sentinel as its parent, so tasks aimed at the
                // sentinel in TrProjectAdSinks concern all of them.
                CurrentHierarchyDao.RecordInCurrentHierarchy (connection, task.Object.ObjectId, HierarchyType.TrProjectAdSinks, TrPhaseTwoEventProcessorAbc.UnclaimedProjects, task.DistRecordId);
                if (task.EventOrigin == RevisionRecordOrigin.Source)
                {
                    // The subscription is created only for Source-origin events. The repository's
                    // own id is passed both as the subscribed object and as the last argument.
                    SubscriptionDao.EnsureEnabledSubscription (connection, task.Object.ObjectId, "Source Repository Subscription", task.Object.ObjectId);
                }
            }
            else
            {
                // Guid.Empty as the parent makes the sentinel a root in both hierarchies.
                CurrentHierarchyDao.RecordInCurrentHierarchy (connection, task.Object.ObjectId, HierarchyType.TrProjectAdSinks, Guid.Empty, task.DistRecordId);
                CurrentHierarchyDao.RecordInCurrentHierarchy (connection, task.Object.ObjectId, HierarchyType.TrProjectAds, Guid.Empty, task.DistRecordId);
            }
        }
        
        public override void ProcessSubscriptionChange (IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {
            // Triggered when a congierator (aka account) regitsers to a repository
            if (task.Object.ObjectId == TrPhaseTwoEventProcessorAbc.UnclaimedProjects)
            {
                // This will trigger the dummy project provider, telling it to create a dummy project for that conigerator if required
                SubscriptionInheritanceDao.PropagateSubscriptionChangeTaskToDependants (connection, task.QueueEntryId, HierarchyType.TrProjectAds, task.Object.ObjectId);
            }
        }
        
        public override void ProcessSubscriptionActivation (IScopedConnection connection, DistributionTask task, Guid uniqueContext)
        {
            // A task without a subscription id fails before any database write.
            if (!task.SubscriptionId.HasValue)
            {
                throw new InvalidDataException();
            }
            var subscriptionRowId = SubscriptionDao.ActivateSubscription (connection, task.SubscriptionId.Value);
            // An activated subscription is expected to carry a start time, and its absence is
            // treated as bad data.
            if (!subscriptionRowId.StartTime.HasValue)
            {
                throw new InvalidDataException();
            }

            // trigger creation of dummy projects that are not assigned to an eb project yet by all current adsinks
            var testAdSink = TrPhaseTwoEventProcessorAbc.UnclaimedProjects;  // this is the "null" adsink used for this when a subscription is activated
            // Uses the RowId returned by the activation, not task.SubscriptionId, as the target
            // subscription.
            SubscriptionInheritanceDao.EnqueueGetReferencedTaskToObject (connection, task.QueueEntryId, HierarchyType.TrProjectAdSinks, testAdSink, subscriptionRowId.RowId);
        }
    }
}
