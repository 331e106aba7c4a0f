using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Security.Cryptography;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.UploadClient.Spi;
using Newtonsoft.Json;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer
{
    /// <summary>
    /// Manages outgoing queue
    /// </summary>
    public class OutgoingQueueManager
    {
        /// <summary>
        /// Info for upload to DMS API
        /// </summary>
        public class OutgoingRecord
        {
            /// <summary>
            /// Description for RootSubscription
            /// </summary>
            public RootSubscriptionEntry RootSubscription { get; set; }
            /// <summary>
            /// Description for RevisionNumber
            /// </summary>
            public ulong RevisionNumber { get; set; }
            /// <summary>
            /// Description for SerializedRecord
            /// </summary>
            public string SerializedRecord { get; set; }
            /// <summary>
            /// Description for Record
            /// </summary>
            public RevisionRecord Record { get; set; }
        }

        /// <summary>
        /// Construct with IPrivateDataLayer in order to initialize several DAOs
        /// </summary>
        /// <param name="dataLayer">data layer</param>
        public OutgoingQueueManager(IDataLayer dataLayer)
        {
            var asPrivateDl = (IPrivateDataLayer)dataLayer;

            SubscriptionDao = asPrivateDl.SubscriptionDao;
            PushQueueDao = asPrivateDl.PushQueueDao;
            PushQueueApi = new PushQueueApi(asPrivateDl);
            DistributionRecordDao = asPrivateDl.DistributionRecordDao;
            EventAssignmentDao = asPrivateDl.EventAssignmentDao;
            RepositoryInfoDao = asPrivateDl.RepositoryInfoDao;
        }

        private ISubscriptionDao SubscriptionDao { get; set; }
        private IPushQueueDao PushQueueDao { get; set; }
        private IPushQueueApi PushQueueApi { get; set; }
        private IDistributionRecordDao DistributionRecordDao { get; set; }
        private IEventAssignmentDao EventAssignmentDao { get; set; }
        private IRepositoryInfoDao RepositoryInfoDao { get; set; }

        /// <summary>
        /// Get Information to upload to DMS
        /// </summary>
        public IList<OutgoingRecord> DequeuRevisionRecords(IScopedConnection connection, uint maxCount, out Action cleanupQueue)
        {
            if (connection == null)
            {
                throw new ArgumentNullException("connection");
            }
            if (maxCount < 1)
            {
                throw new ArgumentException("maxCount must be greater than zero");
            }

            //get all subscriptions
            var subscriptions = SubscriptionDao.GetRootSubscribers(connection).ToDictionary(e => e.RowId, e => e);

            var pushQueue = PushQueueApi.Dequeue(connection, maxCount, null);

            cleanupQueue = () =>
                {
                    PushQueueApi.DeleteQueueEntries(connection, pushQueue);
                };

            var result = pushQueue.Select(entry => new OutgoingRecord()
                {
                    RootSubscription = subscriptions[entry.SubscriberId],
                    RevisionNumber = entry.RevisionNumber,
                    Record = entry.Record,
                    SerializedRecord = entry.Serialized
                }).ToList();

            if (result.Count == (long)maxCount)
            {
                // we maxed out - is there more in the queue?
                var entryCount = PushQueueDao.GetEntryCount(connection);
                if (entryCount > 500)
                {
                    this.GetLogger(MethodBase.GetCurrentMethod()).info("[{0}] Push queue has backlog of {1} items", connection.GetDbName(), entryCount);
                }
            }

            // Always record the timestamp.
            // This also enables us to confirm that the queue is serviced at intervals
            var machineName = Environment.MachineName;
            try
            {
                machineName = System.Net.Dns.GetHostEntry("").HostName;
            }
            catch
            {
                // Ignore;
            }
            RepositoryInfoDao.SetLastUploader(connection, machineName);

            return result;
        }
    }
}
