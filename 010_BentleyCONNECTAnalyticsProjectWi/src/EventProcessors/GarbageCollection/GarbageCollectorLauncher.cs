using System.Reflection;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.GarbageCollection {
    /// <summary>
    /// Removes excess distribution queue entries.
    /// Background data may contain multiple entries for the same revision.
    /// These entries must be kept until all subscriptions have accepted the revision.
    /// Once accepted, non-current entries have to be culled to save space.
    /// </summary>
    internal class GarbageCollectorLauncher {
        public GarbageCollectorLauncher(IPrivateDataLayer privateDataLayer) {
            GarbageCollectorQueueDao = privateDataLayer.GarbageCollectorQueueDao;
            DistributionRecordDao = privateDataLayer.DistributionRecordDao;
            EventAssignmentDao = privateDataLayer.EventAssignmentDao;
        }

        public IGarbageCollectorQueueDao GarbageCollectorQueueDao { get; private set; }

        public IDistributionRecordDao DistributionRecordDao { get; private set; }

        public IEventAssignmentDao EventAssignmentDao { get; private set; }

        public void RunOnConnection(IScopedConnection connection, uint batchSize, out bool outOfJobForNow) {
            outOfJobForNow = false;
            for (uint i = 0; i < batchSize; i++) {
                var gcQueueEntry = GarbageCollectorQueueDao.PullTopEntry(connection);
                // Stop if there is no work to do.
                if (gcQueueEntry == null) {
                    outOfJobForNow = true;
                    return;
                }
                if (gcQueueEntry.DistRecordId == 0) {
                    // When distribution record ID is not set, this task is 'please expand this request please into several requests'.
                    var foundEntries = DistributionRecordDao.FindNonCurrentEntriesByGuid(connection, gcQueueEntry.ObjGuid, batchSize);
                    foreach (var entry in foundEntries) {
                        GarbageCollectorQueueDao.EnqueueTask(connection, gcQueueEntry.ObjGuid, entry.DistRecordId);
                    }
                } else {
                    // Perform purge
                    bool isPurgeable;
                    EventAssignmentDao.PurgePublishedEventsNotInQueue(connection, gcQueueEntry.DistRecordId, out isPurgeable);
                    if (isPurgeable) {
                        DistributionRecordDao.PurgeEntryNotReferencedByEvents(connection, gcQueueEntry.DistRecordId);
                    }
                }
                GarbageCollectorQueueDao.DeleteEntry(connection, gcQueueEntry.QueueEntryId);
            }
            var gcQueueLength = GarbageCollectorQueueDao.GetEntryCount(connection);
            if (gcQueueLength > 500) {
                this.GetLogger(MethodBase.GetCurrentMethod()).info("[{0}] Garbage collector queue has backlog of {1} items", connection.GetDbName(), gcQueueLength);
            }
        }
    }
}
