/*
 * Inventories every row of a hooked table one batch at a time, resuming each pass from the key
 * values stored in the object type's inventory status. The first pass for a type only creates that
 * status and returns. Later passes snapshot up to batchSize rows past the stored keys. They then
 * either record the last row's keys as new progress or, on a short batch, mark the inventory
 * complete. inventoryComplete comes back true once the status is complete, and calls after that do
 * no work.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase0
{
    /// <summary>
    /// One call is one pass over one hooked table; callers repeat it until inventoryComplete comes
    /// back true.
    /// </summary>
    internal interface IObjectInventoryProcessor
    {
        /*
         * Runs the Object Inventory Processor on the given connection
         * 
         * @param batchSize  Number of records to process per pass  
         */
        void RunOnConnection(IScopedConnection connection, uint batchSize, Guid uniqueContext, IDictionary<string, ulong> objectTypeMap, out bool inventoryComplete);

        HookedTableEntry TableEntry { get; }
    }

    internal class ObjectInventoryProcessor : IObjectInventoryProcessor
    {
        public ObjectInventoryProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer)
        {
            DistributionQueueDao = privateDataLayer.DistributionQueueDao;
            DistributionQueueApi = new DistributionQueueApi(privateDataLayer);
            RevisionCaptureDao = privateDataLayer.RevisionCaptureDao;
            TableEntry = tableEntry;
            ObjectTypesDao = privateDataLayer.ObjectTypesDao;
            DistributionRecordDao = privateDataLayer.DistributionRecordDao;
            DistributionRecordApi = new DistributionRecordApi(privateDataLayer);
            SnapshotDao = privateDataLayer.SnapshotDao;
            ObjectInventoryStatusDao = privateDataLayer.ObjectInventoryStatusDao;
            DynamicTableDao = privateDataLayer.DynamicTableDao;
        }

        public HookedTableEntry TableEntry { get; private set; }
        public IDistributionQueueApi DistributionQueueApi { get; private set; }
        public IRevisionCaptureDao RevisionCaptureDao { get; private set; }
        public IObjectTypesDao ObjectTypesDao { get; private set; }
        public IDistributionQueueDao DistributionQueueDao { get; private set; }
        public IDistributionRecordDao DistributionRecordDao { get; private set; }
        public IDistributionRecordApi DistributionRecordApi { get; private set; }
        public ISnapshotDao SnapshotDao { get; private set; }
        public IObjectInventoryStatusDao ObjectInventoryStatusDao { get; private set; }
        public IDynamicTableDao DynamicTableDao { get; private set; }

        public void RunOnConnection(IScopedConnection connection, uint batchSize, Guid uniqueContext, IDictionary<string, ulong> objectTypeMap, out bool inventoryComplete)
        {
            this.GetLogger(MethodBase.GetCurrentMethod()).debug(String.Format("Start: Inventory processor on \"{0}\"", TableEntry.ObjectType));
            // Start and end are logged around the virtual implementation; an exception skips the
            // end log.
            RunOnConnectionImpl(connection, batchSize, uniqueContext, objectTypeMap, out inventoryComplete);
            this.GetLogger(MethodBase.GetCurrentMethod()).debug(String.Format("End: Inventory processor on \"{0}\"", TableEntry.ObjectType));
        }

        public virtual void RunOnConnectionImpl(IScopedConnection connection, uint batchSize, Guid uniqueContext, IDictionary<string, ulong> objectTypeMap, out bool inventoryComplete)
        {
            inventoryComplete = false;

            // The table's object type must be in the map, or the indexer throws
            // KeyNotFoundException.
            ulong objectTypeKey = objectTypeMap[TableEntry.ObjectType];
            ObjectInventoryStatusDaoEntry entry = ObjectInventoryStatusDao.GetObjectStatus(connection, objectTypeKey);
            if (entry != null && entry.IsComplete)
            {
                inventoryComplete = true;
                return;
            }

            // If no progress is found, create one but don't do anything else this pass
            if (entry == null)
            {
                // A missing status is created here and the pass ends without snapshotting, so the
                // first rows are taken on the next call.
                bool inventoryWasNryNull = ObjectInventoryStatusDao.InitInventoryProgress(connection, objectTypeKey, TableEntry.TableInfo);
                return;
            }

            ObjectIdVal[] lastIds = entry != null ? entry.LastIds : null;

            // Dynamic tables need their rev table before snapshotting, so it is created when
            // verification fails.
            if (TableEntry.TableInfo.IsDynamic)
            {
                if (!DynamicTableDao.VerifyRevTable(connection, TableEntry))
                {
                    DynamicTableDao.CreateRevTable(connection, TableEntry);
                }
            }

            // Stored keys are passed as plain values, each being the first non-null of DateTime,
            // Guid and Id; null lastIds start from the beginning of the table.
            IList<ObjectInventoryItem> snapshotRecords = SnapshotDao.CreateRowSnapshots(
                connection, 
                TableEntry.TableInfo, 
                TableEntry.ObjectType, 
                batchSize, 
                uniqueContext, 
                lastIds != null 
                    ? new List<object>(lastIds.Select(i => i.DateTime ?? (object) i.Guid ?? i.Id))
                    : null);

            this.GetLogger(MethodBase.GetCurrentMethod()).info("[{0}] Inventory has processed {2} items for type {1}", connection.GetDbName(), TableEntry.ObjectType, snapshotRecords.Count);

            // A full batch means more rows may follow: with batchSize 500, a pass returning 500
            // rows records progress and one returning 499 marks completion. If exactly 500 rows
            // remained, the next pass returns 0 and completes then.
            if (snapshotRecords.Count >= batchSize)
            {
                // If a full batch was taken, then there must be further records to process next time
                // Record progress after this batch
                List<ObjectIdVal> idList = snapshotRecords.Last().IdValues.ToList();
                // Keys are padded to three entries, so a single-column key [42] is stored as [42,
                // empty, empty].
                while (idList.Count < 3)
                {
                    // Fill the lastProcessed field with a row of trailing empty values to match the number of comparison fields
                    idList.Add(new ObjectIdVal());
                }
                ObjectIdVal[] lastProcessed = idList.ToArray();
                
                // The previous lastIds go along with the new ones; a false result is logged as
                // another thread having moved the progress first, and the pass ends without
                // reporting completion.
                bool recordOk = ObjectInventoryStatusDao.RecordInventoryProgress(connection, objectTypeKey, lastProcessed, lastIds, (ulong)snapshotRecords.Count);

                if (!recordOk)
                {
                    this.GetLogger(MethodBase.GetCurrentMethod()).warning("[{0}] Inventory for type {1} was outrun by other execution thread", connection.GetDbName(), TableEntry.ObjectType);
                    return;
                }
            }
            else
            {
                // Fewer records than a complete batch, mark complete and let downstream processes know
                this.GetLogger(MethodBase.GetCurrentMethod()).info("[{0}] Inventory is now complete for type {1}", connection.GetDbName(), TableEntry.ObjectType);
                // Completion is stored with this batch's count and reported to the caller, so
                // later passes stop at the IsComplete check.
                ObjectInventoryStatusDao.RecordInventoryComplete(connection, objectTypeKey, (ulong)snapshotRecords.Count);
                inventoryComplete = true;
            }
        }
    }
}
