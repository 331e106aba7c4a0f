using System;
using System.Collections.Generic;
using System.Reflection;
using System.Threading.Tasks;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.SqlServer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    /// <summary>
    /// See DB_DistributionQueue.sql.
    /// </summary>
    class DistributionQueueDao: IDistributionQueueDao
    {
        private readonly IDistributionQueueDao m_impl;

        public DistributionQueueDao(DatabaseType databaseType)
        {
            m_impl = (databaseType == DatabaseType.Oracle) ? (IDistributionQueueDao)new Oracle.DistributionQueueDaoImpl() : new DistributionQueueDaoImpl();
        }

        private IDistributionQueueDao Impl
        {
            get { return m_impl; }
        }


        /// <summary>
        /// Enqueues a task to the queue.
        /// </summary>
        /// <param name="connection">The data connection to use.</param>
        /// <param name="distributionQueueTaskType">Specifies the task type to process. Each task from one DistrRecord is distiguished by its ordinalNo.</param>
        /// <param name="distrRecordId">Record Id of the record (log, for DMS case) from which this work item is derived.
        /// Multiple work items are derived from one log record.</param>
        /// <param name="eventOrigin">Type of precursor of this task.</param>
        /// <param name="revision">Revision of the precursor of this task. The first revision has revision number 1.</param>
        /// <param name="timestampUtc">Time of the precursor of this task.</param>
        /// <param name="ordinalNo">Ordinal number of this task in its DistrRecord.</param>
        /// <param name="subscription">The subscription of when this task originated.</param>
        /// <returns>Id of the new queue entry.</returns>
        public UInt64 EnqueueTask(IScopedConnection connection, DistributionQueueTaskType distributionQueueTaskType, UInt64 distrRecordId, RevisionRecordOrigin eventOrigin, UInt64 revision, UtcDateTime timestampUtc, UInt64 ordinalNo, UInt64? subscription, UInt64 srcRecordId)
        {
            return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(),
                () => Impl.EnqueueTask(connection, distributionQueueTaskType, distrRecordId, eventOrigin, revision, timestampUtc, ordinalNo, subscription, srcRecordId));
        }

        /// <summary>
        /// Gets number of DistributionQueue table rows.
        /// </summary>
        /// <param name="connection">The data connection to use.</param>
        /// <returns>Number of DistributionQueue table rows.</returns>
        public UInt64 GetEntryCount(IScopedConnection connection)
        {
            return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.GetEntryCount(connection));
        }

        /// <summary>
        /// Enqueues a task to the queue from a trigger-captured record.
        /// </summary>
        /// <param name="connection">The data connection to use.</param>
        /// <param name="typeid">PW TypeID.</param>
        /// <param name="objGuid">The PW e-Tag object guid.</param>
        /// <param name="revisionId">The PW revisionID for this change.</param>
        /// <param name="timestampUtc">Time of the precursor of this task.</param>
        /// <param name="ordinalNo">Ordinal number of this task in its DistrRecord.</param>
        /// <param name="json">JSON containing InfoMap asTable and asJson fields.</param>
        /// <param name="distributionQueueTaskType">Specifies the task type to process.</param>
        /// <param name="eventOrigin">Type of precursor of this task.</param>
        /// <param name="table">The table for which the record was captured.</param>
        /// <param name="recordRowId">digi_rowid for the record.</param>
        /// <returns>The Id of the new queue entry, or null if a newer revision is already in the distribution queue.</returns>
        public UInt64? EnqueueTriggerCaptureRecord(IScopedConnection connection, UInt64 typeid, Guid objGuid, UInt64 revisionId, UtcDateTime timestampUtc, UInt64 ordinalNo, string json, DistributionQueueTaskType distributionQueueTaskType, RevisionRecordOrigin eventOrigin, HookedTable table, UInt64 recordRowId)
        {
            return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(),
                () => Impl.EnqueueTriggerCaptureRecord(connection, typeid, objGuid, revisionId, timestampUtc, ordinalNo, json,
                                                       distributionQueueTaskType, eventOrigin, table, recordRowId));
        }

        /// <summary>
        /// Retrieves the top entry from the queue. Entries in the queue
        /// are ordered by DistrRecId, RevisionNumber, OrdinalNumber and QueueEntryID.
        /// </summary>
        /// <param name="connection">The data connection to use.</param>
        /// <param name="maxSafeOrdinalNo">The latest ordinal number up to which it is guaranteed that no more events will ever be published.</param>
        /// <returns>The QueueEntryId and the TaskType.</returns>
        public DistributionQueueDaoEntry GetTopEntry(IScopedConnection connection, UInt64? maxSafeOrdinalNo)
        {
            return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.GetTopEntry(connection, maxSafeOrdinalNo));
        }

        /// <summary>
        /// Deletes an entry from the queue.
        /// </summary>
        /// <param name="connection">The data connection to use.</param>
        /// <param name="queueEntryId">Id of the queue entry to delete.</param>
        public void DeleteEntry(IScopedConnection connection, UInt64 queueEntryId)
        {
            this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.DeleteEntry(connection, queueEntryId));
        }


        /// <summary>
        /// Retrieves a given number of top entries from the queue, but does not delete them.
        /// Entries in the queue are ordered by DistrRecId.
        /// </summary>
        /// <param name="connection">The data connection to use.</param>
        /// <param name="maxCount">Max number of entries to retrieve.</param>
        public List<DistributionQueueDaoEntry> PeekEntries(IScopedConnection connection, UInt32 maxCount)
        {
            return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.PeekEntries(connection, maxCount));
        }
    }

    /// <summary>
    /// Represents an entry in the queue.
    /// </summary>
    class DistributionQueueDaoEntry
    {

        /// <summary>
        /// Initializes a new entry instance.
        /// </summary>
        /// <param name="queueEntryId">QueueEntryId of the queue entry.</param>
        /// <param name="taskType">Task type of the queue entry.</param>
        /// <param name="distRecordId">Record Id (from DistrRecord table) of the entry.</param>
        /// <param name="eventOrigin">Type of precursor of this task.</param>
        /// <param name="revisionNumber">Revision of the precursor of this task. The first revision has revision number 1.</param>
        /// <param name="timestampUtc">UTC time of the precursor of this task.</param>
        /// <param name="ordinalNumber">Ordinal number of this task in its DistrRecord.</param>
        /// <param name="sourceRecordId">Event that caused the publishing of this data.</param>
        /// <param name="subscriptionId">Subscription ID of the source of this record. ProjectWise only.</param>
        public DistributionQueueDaoEntry(UInt64 queueEntryId, DistributionQueueTaskType taskType, UInt64 distRecordId, RevisionRecordOrigin eventOrigin, UInt64 revisionNumber, UtcDateTime timestampUtc, UInt64 ordinalNumber, UInt64? subscriptionId, UInt64 sourceRecordId)
        {
            OrdinalNumber = ordinalNumber;
            SourceRecordId = sourceRecordId;
            SubscriptionId = subscriptionId;
            RevisionNumber = revisionNumber;
            TimestampUtc = timestampUtc;
            DistRecordId = distRecordId;
            EventOrigin = eventOrigin;
            QueueEntryId = queueEntryId;
            TaskType = taskType;
        }

        /// <summary>
        /// Gets the QueueEntryID.
        /// </summary>
        public UInt64 QueueEntryId { get; private set; }

        /// <summary>
        /// Gets Record Id from the DistrRecord table.
        /// </summary>
        public UInt64 DistRecordId { get; private set; }

        /// <summary>
        /// Gets the type of event that triggered this queue entry.
        /// </summary>
        public RevisionRecordOrigin EventOrigin { get; private set; }

        /// <summary>
        /// Gets the revision number of the event that triggered this queue entry.
        /// </summary>
        public UInt64 RevisionNumber { get; private set; }

        /// <summary>
        /// Gets the ordinal number of the event that triggered this queue entry.
        /// </summary>
        public UInt64 OrdinalNumber { get; private set; }

        /// <summary>
        /// Gets the timestamp of the event that triggered this queue entry.
        /// </summary>
        public UtcDateTime TimestampUtc { get; private set; }

        /// <summary>
        /// Gets the queue entry task type.
        /// </summary>
        public DistributionQueueTaskType TaskType { get; private set; }

        /// <summary>
        /// Gets the subscription even that returned this result
        /// </summary>
        public UInt64? SubscriptionId { get; private set; }
        public UInt64 SourceRecordId { get; private set; }

        public override string ToString()
        {
            return
                $"E{QueueEntryId}-R{RevisionNumber}-{EventOrigin}";
        }

    }
}
