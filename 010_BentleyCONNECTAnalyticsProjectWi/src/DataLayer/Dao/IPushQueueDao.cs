/*
 * Declares the push-queue operations and two entry shapes. The operations are counting, enqueueing
 * an event for a subscriber, reading joined entries with or without removing them, and deleting
 * one entry by id.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao {

    using System.Collections.Generic;
    using Connection;

    internal interface IPushQueueDao {
        ulong GetEntryCount(IScopedConnection connection);

        void Enqueue(IScopedConnection connection, ulong subscriber, ulong eventId);

        /// <summary>
        /// A subscriber is required here. DequeueJoined makes it optional, so the two calls cannot
        /// be swapped without supplying one.
        /// </summary>
        List<PushQueueDaoJoinedEntry> PeekJoined(IScopedConnection connection, uint maxCount, ulong subscriber);
        List<PushQueueDaoJoinedEntry> DequeueJoined(IScopedConnection connection, uint maxCount, ulong? subscriber = null);

        void Delete(IScopedConnection connection, ulong entryId);
    }

    /// <summary>
    /// Every property has a public setter, so instances can be filled in field by field after
    /// construction.
    /// </summary>
    internal class PushQueueDaoEntryOld {
        public ulong QueueRowId { get; set; }
        public ulong RevisionNumber { get; set; }
        public string Data { get; set; }
    }

    /// <summary>
    /// All three ids are set only by the constructor, and the private setters keep them fixed
    /// afterwards.
    /// </summary>
    internal class PushQueueDaoEntry {
        public PushQueueDaoEntry(ulong queueRowId, ulong eventId, ulong subscriptionId)
        {
            SubscriptionId = subscriptionId;
            EventId = eventId;
            QueueRowId = queueRowId;
        }

        public ulong QueueRowId { get; private set; }
        public ulong EventId { get; private set; }
        public ulong SubscriptionId { get; private set; }
    }
}
