/*
 * Runs phase one for a hooked table. It selects a batch of captures, serializes each record to
 * JSON in parallel, and enqueues the records one by one. It then stores a watermark ordinal in the
 * object inventory status. SelectCaptures, DeleteCaptureRow, GetObjectTypeId and Enqueue are
 * virtual, so subclasses can change the capture source and queue target while RunOnConnection
 * keeps the ordering and watermark logic. Enqueue reports each outcome through a callback that
 * feeds the watermark.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1
{
    internal partial interface IPhaseOneEventProcessor
    {
        HookedTableEntry TableEntry { get; }
    }

    internal class PhaseOneEventProcessor : IPhaseOneEventProcessor
    {
        /// <summary>
        /// Replaced with a copy of the caller's map at the start of every RunOnConnection, so
        /// lookups before the first run find nothing.
        /// </summary>
        protected Dictionary<string, ulong> m_objectTypeMap = new Dictionary<string, ulong>();

        public PhaseOneEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer)
        {
            DistributionQueueDao = privateDataLayer.DistributionQueueDao;
            DistributionQueueApi = new DistributionQueueApi(privateDataLayer);
            RevisionCaptureDao = privateDataLayer.RevisionCaptureDao;
            TableEntry = tableEntry;
            ObjectTypesDao = privateDataLayer.ObjectTypesDao;
            DistributionRecordDao = privateDataLayer.DistributionRecordDao;
            DistributionRecordApi = new DistributionRecordApi(privateDataLayer);
            ObjectInventoryStatusDao = privateDataLayer.ObjectInventoryStatusDao;
        }

        public HookedTableEntry TableEntry { get; private set; }
        public IDistributionQueueApi DistributionQueueApi { get; private set; }
        public IRevisionCaptureDao RevisionCaptureDao { get; private set; }
        public IObjectTypesDao ObjectTypesDao { get; private set; }
        public IDistributionQueueDao DistributionQueueDao { get; private set; }
        public IDistributionRecordDao DistributionRecordDao { get; private set; }
        public IDistributionRecordApi DistributionRecordApi { get; private set; }
        public IObjectInventoryStatusDao ObjectInventoryStatusDao { get; private set; }

        public virtual List<RevisionCapture> SelectCaptures(IScopedConnection connection, uint batchSize, Guid uniqueContext, TimeZoneInfo dbTimeZone)
        {
            // A table flagged missing yields no captures instead of a query against it.
            if (TableEntry.TableInfo.MissingTable)
            {
                return new List<RevisionCapture>();
            }
            return RevisionCaptureDao.Select(connection, TableEntry.TableInfo, TableEntry.ObjectType, batchSize, uniqueContext, dbTimeZone);
        }

        /// <summary>
        /// The base capture source needs no per-row delete, so this does nothing.
        /// </summary>
        public virtual void DeleteCaptureRow(IScopedConnection connection, RevisionCapture revisionCapture)
        {
        }

        public virtual ulong GetObjectTypeId(IScopedConnection connection, RevisionCapture capture)
        {
            // Throws KeyNotFoundException for a type absent from this run's map.
            return m_objectTypeMap[capture.Record.Header.ObjectType];
        }

        public virtual void Enqueue(IScopedConnection connection, RevisionCapture revRecord, string json, Action<ulong?> postprocess)
        {
            ulong objectTypeId = GetObjectTypeId(connection, revRecord);
            // A null entry id means the record was not queued; postprocess receives the id either
            // way.
            ulong? entryId = DistributionQueueApi.EnqueueTriggerCaptureRecord(connection, revRecord, objectTypeId, TableEntry.TableInfo, json);
            postprocess(entryId);
        }

        public void RunOnConnection(IScopedConnection connection, uint batchSize, ulong earliestUnprocessedEventOrdinal, Guid uniqueContext, TimeZoneInfo dbTimeZone, IDictionary<string, ulong> objectTypeMap, out bool outOfJobForNow)
        {
            this.GetLogger(MethodBase.GetCurrentMethod()).debug(String.Format("Start: PhaseOne processor on \"{0}\"", TableEntry.ObjectType));

            List<RevisionCapture> records = SelectCaptures(connection, batchSize, uniqueContext, dbTimeZone);
            
            // Set before anything is enqueued, so it is true only when nothing was selected, even
            // if every enqueue later fails.
            outOfJobForNow = records.Count == 0;

            // Pre-populate object type map
            m_objectTypeMap = new Dictionary<string, ulong>(objectTypeMap);
        
            // Concurrently serialize all records into json strings
            ParallelOptions options = new ParallelOptions { MaxDegreeOfParallelism = Environment.ProcessorCount };
            // Each worker writes only its own index, so the array needs no lock and stays aligned
            // with records for the zip below.
            string[] jsons = new string[records.Count];
            Parallel.For(0, records.Count, options, i =>
            {
                jsons[i] = DaoConvert.SerializeRevisionRecord(records[i].Record);
            });

            // Combine captures and json back together
            IEnumerable<Tuple<RevisionCapture, string>> zipped = records.Select((c, i) => Tuple.Create(c, jsons[i]));

            // Write enqueue records locally, including the json just serialized
            ulong earliestMiss = earliestUnprocessedEventOrdinal;
            ulong? lastProcessed = null;

            // Setup for ObjectInventoryStatusDao MaxUnionOrdinal update at end
            ulong objectTypeKey = objectTypeMap[TableEntry.ObjectType];

            // Enqueue runs in capture order on this thread, so the callback's writes to
            // earliestMiss and lastProcessed need no synchronization.
            foreach (var t in zipped)
            {
                RevisionCapture revRecord = t.Item1;
                string json = t.Item2;
                
                this.GetLogger(MethodBase.GetCurrentMethod()).trace("Processing capture of {0}", revRecord.Record.Header.ObjectType);

                RevisionCapture rec = revRecord;
                Enqueue(connection, revRecord, json, entryId =>
                {
                    if (entryId != null)
                    {
                        // lastProcessed ends as the ordinal of the last queued capture in
                        // iteration order, not the largest one.
                        lastProcessed = rec.OrdinalNumber;
                    }
                    else if (rec.OrdinalNumber < earliestMiss)
                    {
                        earliestMiss = rec.OrdinalNumber;
                    }
                });
            }

            // Example: with an incoming value of 100 and captures 40 (queued), 50 (missed) and 60
            // (queued), earliestMiss becomes 50 and lastProcessed 60, so 49 is stored. If all
            // three are queued, lastProcessed 60 lowers the value and 59 is stored.
            if (earliestMiss < earliestUnprocessedEventOrdinal)
            {
                earliestUnprocessedEventOrdinal = earliestMiss;
            }
            if ((lastProcessed != null) && (lastProcessed.Value < earliestUnprocessedEventOrdinal))
            {
                earliestUnprocessedEventOrdinal = lastProcessed.Value;
            }
            // The stored value is one below the lowest ordinal still counted as unprocessed.
            ObjectInventoryStatusDao.RecordMaxUnionOrdinal(connection, objectTypeKey, earliestUnprocessedEventOrdinal - 1);

            this.GetLogger(MethodBase.GetCurrentMethod()).debug(String.Format("End: PhaseOne processor on \"{0}\"", TableEntry.ObjectType));
        }
    }
}
