/*
 * Reads published revision records from the push queue and clears them once they are handled.
 * Dequeue and PeekForSubscriber both fetch joined queue rows through the push queue DAO and
 * convert each row with DaoConvert into a QueuedRevisionRecord. DeleteQueueEntries then removes
 * rows by their QueueRowId and, for each one, queues a garbage-collector task for the record's
 * object id.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer
{
    internal class PushQueueApi : IPushQueueApi
    {
        public PushQueueApi(IPrivateDataLayer dataLayer)
        {
            PushQueueDao = dataLayer.PushQueueDao;
            GarbageCollectorQueueDao = dataLayer.GarbageCollectorQueueDao;
        }

        protected IGarbageCollectorQueueDao GarbageCollectorQueueDao { get; private set; }
        protected IPushQueueDao PushQueueDao { get; private set; }

        public List<QueuedRevisionRecord> Dequeue(IScopedConnection connection, uint maxCount, ulong? subscriber = default(ulong?))
        {
            // The subscriber is optional here and reaches the DAO as given, null included.
            List<PushQueueDaoJoinedEntry> daoEntries = PushQueueDao.DequeueJoined(connection, maxCount, subscriber);
            return daoEntries.Select(DaoConvert.PushQueueDaoEntryToDto).ToList();
        }

        public List<QueuedRevisionRecord> PeekForSubscriber(IScopedConnection connection, ulong subscriber, uint maxCount)
        {
            List<PushQueueDaoJoinedEntry> daoEntries = PushQueueDao.PeekJoined(connection, maxCount, subscriber);
            return daoEntries.Select(DaoConvert.PushQueueDaoEntryToDto).ToList();
        }

        public void DeleteQueueEntries(IScopedConnection connection, IEnumerable<QueuedRevisionRecord> entries)
        {
            foreach (QueuedRevisionRecord entry in entries)
            {
                // The row and object id are copied into locals before the transaction lambda
                // captures them.
                ulong row = entry.QueueRowId;
                Guid objId = entry.Record.Header.ObjectId;
                this.GetLogger(MethodInfo.GetCurrentMethod()).trace("Deleting from queue published event {0} of {1}",
                    entry.Record.Header.RevisionRecordOrigin, entry.Record.Header.ObjectType);
                // Each entry gets its own ScopedTransaction.Process call. The delete and the
                // garbage-collector enqueue for that entry run together on the connection it hands
                // in, separately from other entries.
                ScopedTransaction.Process(connection, (trConn,closure)=>
                {
                    PushQueueDao.Delete(trConn, row);
                    GarbageCollectorQueueDao.EnqueueTask(trConn, objId, 0);
                });
            }
        }

    }
}
