/*
 * Moves unpublished event assignments into the push queue on each tick. For every published
 * subscriber it selects up to batchSize unpublished assignments. For each one, it marks the
 * assignment published and enqueues it for that subscriber in the same transactional step. It
 * reports back whether the pass found any work, so the caller knows whether to run again before
 * the next tick.
 */
#region Imports

using System.Collections.Generic;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase3;

#endregion

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase3
{
    internal class PhaseThreeProcessorLauncher
    {
        #region Constructors

        /// <summary>
        /// The three DAOs are read once from the data layer here and reused for every later run.
        /// </summary>
        public PhaseThreeProcessorLauncher(IPrivateDataLayer privateDataLayer)
        {
            this.SubscriptionDao = privateDataLayer.SubscriptionDao;
            this.PushQueueDao = privateDataLayer.PushQueueDao;
            this.EventAssignmentDao = privateDataLayer.EventAssignmentDao;
        }

        #endregion

        #region Protected Members

        protected IEventAssignmentDao EventAssignmentDao
        {
            get;
            private set;
        }

        protected ISubscriptionDao SubscriptionDao
        {
            get;
            private set;
        }

        protected IPushQueueDao PushQueueDao
        {
            get;
            private set;
        }

        #endregion

        #region Public API

        /// <param name="outOfJobForNow">Indicates that there is nothing more to do before next tick</param>
        public void RunOnConnection(IScopedConnection connection, uint batchSize, out bool outOfJobForNow)
        {
            var subscribers = SubscriptionDao.GetPublishedSubscribers(connection);
            bool outOfTheJob = true;
            foreach (var subscriber in subscribers)
            {
                var subscriberId = subscriber.RowId;

                // The batch limit applies per subscriber, so one call may handle up to subscribers
                // × batchSize events; for example, 3 subscribers with batchSize 100 can move up to
                // 300.
                List<EventAssignmentDaoEntry> unpublishedAssignments
                   = EventAssignmentDao.SelectUnpublishedAssignments(connection, subscriber.RowId, batchSize);

                foreach (var anevent in unpublishedAssignments)
                {
                    // Any selected assignment means more may remain, so outOfJobForNow ends up
                    // true only when every subscriber returned an empty list.
                    outOfTheJob = false;

                    var currentEvent = anevent;
                    // Marking and enqueuing both use trConnection inside
                    // ScopedTransaction.Process, so they are handled as one unit per event.
                    ScopedTransaction.Process(connection, (trConnection, tc) =>
                    {
                        bool wasPublished = EventAssignmentDao.SetPublished(trConnection, currentEvent.RowId);
                        // Nothing is enqueued when SetPublished returns false, so an assignment is
                        // pushed only by the call that actually marked it.
                        if (wasPublished)
                        {
                            PushQueueDao.Enqueue(trConnection, subscriberId, currentEvent.RowId);
                        }
                    });
                }
            }
            outOfJobForNow = outOfTheJob;
        }

        #endregion
    }
}
