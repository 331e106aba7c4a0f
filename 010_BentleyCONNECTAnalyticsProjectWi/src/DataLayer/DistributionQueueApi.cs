/*
 * Records revision captures for distribution and hands them back out one at a time. Queuing a
 * capture for processing first stores its serialized record through DistributionRecordApi and then
 * queues a task that points at that record's id. GetTopEntry reverses this: it reads the top queue
 * row and loads the record that row references into a DistributionTask. GetTopEntry issues no
 * delete itself, so a caller finishes a task by passing its QueueEntryId to DeleteEntry.
 */
using System;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer
{
    internal class DistributionQueueApi : IDistributionQueueApi
    {
        private readonly IDistributionQueueDao m_distributionQueueDao;
        private readonly IDistributionRecordApi m_distributionRecordApi;

        public DistributionQueueApi(IPrivateDataLayer privateDataLayer)
        {
            m_distributionQueueDao = privateDataLayer.DistributionQueueDao;
            // The record API is built over the same data layer, so both the record DAO and the
            // queue DAO come from one source.
            m_distributionRecordApi = new DistributionRecordApi(privateDataLayer);
        }

        public ulong? EnqueueTriggerCaptureProcessing(IScopedConnection connection, RevisionCapture capture, ulong typeId)
        {
            var distRecordId = m_distributionRecordApi.InsertRecord(connection, capture, typeId);
            // A null id means no record was stored; then no task is queued and null goes back to
            // the caller.
            if (distRecordId!=null)
            {
                // The task carries the record id plus the capture's origin, revision number,
                // timestamp and ordinal. Both writes use the caller's connection, and this method
                // opens no transaction of its own.
                m_distributionQueueDao.EnqueueTask(connection, DistributionQueueTaskType.TriggerCaptureProcessing,
                    distRecordId.Value,
                    capture.Record.Header.RevisionRecordOrigin, capture.ObjectRevisionNumber,
                    new UtcDateTime(capture.Record.Header.RevTimestampUtc), capture.OrdinalNumber, null, 0);
            }
            return distRecordId;
        }

        public ulong? EnqueueTriggerCaptureRecord(IScopedConnection connection, RevisionCapture capture, ulong typeId, Tables.HookedTable table, String json)
        {
            // Unlike EnqueueTriggerCaptureProcessing, this path stores no separate record through
            // DistributionRecordApi: the JSON text, hooked table and capture row id go to the
            // queue DAO in one call, and its result is returned unchanged.
            return m_distributionQueueDao.EnqueueTriggerCaptureRecord(connection, typeId, capture.Record.Header.ObjectId, capture.ObjectRevisionNumber,
                        new UtcDateTime(capture.Record.Header.RevTimestampUtc), capture.OrdinalNumber, json,
                        DistributionQueueTaskType.TriggerCaptureProcessing,
                        capture.Record.Header.RevisionRecordOrigin, table, capture.CaptureRowId);
        }

        public DistributionTask GetTopEntry(IScopedConnection connection, ulong? maxSafeOrdinalNo)
        {
            // maxSafeOrdinalNo is passed to the DAO unchanged, null included.
            DistributionQueueDaoEntry queueEntry = m_distributionQueueDao.GetTopEntry(connection, maxSafeOrdinalNo);
            if (queueEntry==null)
            {
                return null;
            }
            // The record is looked up by the queue row's DistRecordId, the id that
            // EnqueueTriggerCaptureProcessing returned when it stored the record.
            DistributionRecordEntry record = m_distributionRecordApi.LoadEntryById(connection, queueEntry.DistRecordId);
            return new DistributionTask(queueEntry, record);
        }

        public void DeleteEntry(IScopedConnection connection, ulong queueEntryId)
        {
            m_distributionQueueDao.DeleteEntry(connection, queueEntryId);
        }
    }
}
