/*
 * Joins a distribution queue row with the record it references. The constructor copies the queue
 * entry's fields and keeps the loaded DistributionRecordEntry as Object, and every property is set
 * only there.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto
{
    internal class DistributionTask
    {
        public DistributionTask(DistributionQueueDaoEntry queueEntry, DistributionRecordEntry record)
        {
            Object = record;
            QueueEntryId = queueEntry.QueueEntryId;
            TaskType = queueEntry.TaskType;
            EventOrigin = queueEntry.EventOrigin;
            RevisionNumber = queueEntry.RevisionNumber;
            OrdinalNumber = queueEntry.OrdinalNumber;
            TimestampUtc = queueEntry.TimestampUtc;
            DistRecordId = queueEntry.DistRecordId;
            SubscriptionId = queueEntry.SubscriptionId;
        }

        /// <summary>
        /// Identifies the queue row itself; this is the id DeleteEntry takes, and it is distinct
        /// from DistRecordId.
        /// </summary>
        public ulong QueueEntryId { get; private set; }

        public ulong DistRecordId { get; private set; }

        public RevisionRecordOrigin EventOrigin { get; private set; }

        public ulong RevisionNumber { get; private set; }

        public UtcDateTime TimestampUtc { get; private set; }

        public DistributionQueueTaskType TaskType { get; private set; }

        public ulong? SubscriptionId { get; private set; }

        public ulong OrdinalNumber { get; private set; }

        /// <summary>
        /// The record loaded for DistRecordId, stored as passed in without any check.
        /// </summary>
        public DistributionRecordEntry Object { get; private set; }
    }
}
