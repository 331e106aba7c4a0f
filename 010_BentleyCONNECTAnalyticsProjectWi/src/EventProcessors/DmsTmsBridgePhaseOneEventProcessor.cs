/*
 * Feeds phase one from the TMS push queue instead of a capture table. SelectCaptures finds the TMS
 * subscription for the scanned DMS repository and peeks up to batchSize queued records for it.
 * Project advertisement records are handled on the spot and removed from the queue. Every other
 * record is returned with a CrossRegionRelay origin relabelled as CrossRegionRelayReplicated.
 * Enqueue writes each capture to the distribution queue inside a scoped transaction and deletes
 * its push queue row only when an entry id comes back. Object type ids come from the map the base
 * class fills each run, and otherwise from a cache over the DMS data layer.
 */
using System;
using System.Collections.Generic;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors
{
    /*
     * This processor is handling coordination between
     * DMS and TMS
     */
    internal class DmsTmsBridgePhaseOneEventProcessor : PhaseOneEventProcessor
    {
        private readonly ObjectTypeCache m_objectTypeCache;

        public IPwConnectionSet PwConnectionSet { get; private set; }

        public DmsTmsBridgePhaseOneEventProcessor(HookedTableEntry tableEntry, IPwConnectionSet pwConnectionSet)
            : base(tableEntry, pwConnectionSet.DmsConnectionSet.DataLayer)
        {
            PwConnectionSet = pwConnectionSet;
            m_objectTypeCache = new ObjectTypeCache(pwConnectionSet.DmsConnectionSet.DataLayer);
        }

        public override List<RevisionCapture> SelectCaptures(IScopedConnection connectionDms, uint batchSize, Guid uniqueContext, TimeZoneInfo dbTimeZone)
        {
            IPrivateDataLayer dlDms = PwConnectionSet.DmsConnectionSet.DataLayer;
            IPrivateDataLayer dlTms = PwConnectionSet.TmsConnectionSet.DataLayer;

            // Tray1 is the TMS connection used for every subscription, push queue and distribution
            // task call in this class, whatever connection the caller passes in.
            IConnectionScope tray1 = PwConnectionSet.TmsConnectionSet.Tray1;

            // Find out which repository we are scanning
            RepositoryInfo dmsRepositoryInfo = dlDms.RepositoryInfoDao.GetRepositoryInfo(connectionDms);

            // Find taskman subscription for this repository
            ISubscriptionDao subscriptionDao = dlTms.SubscriptionDao;
            IRepositoryInfoDao tmsRepositoryInfoDao = dlTms.RepositoryInfoDao;
            string connectionString = "";
            // Without a DbConnection the repository is registered with an empty connection string;
            // otherwise the string is "DataSource\Database", e.g. "dbhost\pwdb".
            if (connectionDms.DbConnection != null)
            {
                connectionString = String.Format("{0}\\{1}",
                    connectionDms.DbConnection.DataSource,
                    connectionDms.DbConnection.Database);
            }

            RootSubscriptionEntry subscription = subscriptionDao.FindSubscription(tray1.Connection, dmsRepositoryInfo.RepositoryId);
            // With no subscription yet, the repository is only registered as a source and nothing
            // is captured this pass.
            if (subscription == null)
            {
                // Ensure there is an entry in the source repository table
                tmsRepositoryInfoDao.EnsureSourceRepositoryEntry(tray1.Connection, dmsRepositoryInfo.RepositoryId, connectionString);
                return new List<RevisionCapture>();
            }

            IPushQueueApi queueApi = new PushQueueApi(dlTms);
            // Peeking does not remove rows; each row leaves the queue through DeleteCaptureRow,
            // either right away for advertisements or after a successful Enqueue.
            List<QueuedRevisionRecord> queuedRecords = queueApi.PeekForSubscriber(tray1.Connection, subscription.RowId, batchSize);

            List<RevisionCapture> captures = new List<RevisionCapture>();

            foreach (QueuedRevisionRecord qrec in queuedRecords)
            {
                if (qrec.Record.Header.ObjectType == "BentleyTransmittals.ProjectAd")
                {
                    ProcessProjectAdvertisement(connectionDms, qrec, subscription);
                    DeleteCaptureRow(connectionDms, new RevisionCapture(qrec.QueueRowId, qrec.Record));
                    continue;
                }

                RevisionRecordHeader oldHeader = qrec.Record.Header;
                // The header is rebuilt field by field because only the origin changes:
                // CrossRegionRelay becomes CrossRegionRelayReplicated, and any other origin is
                // kept.
                RevisionRecordHeader newHeader = new RevisionRecordHeader(
                    oldHeader.ObjectType,
                    oldHeader.ObjectId,
                    oldHeader.RevisionId,
                    oldHeader.EventRevisionId,
                    oldHeader.RevTimestampUtc,
                    oldHeader.RevisionRecordOrigin == RevisionRecordOrigin.CrossRegionRelay
                        ? RevisionRecordOrigin.CrossRegionRelayReplicated
                        : oldHeader.RevisionRecordOrigin);
                RevisionRecord remappedRecord = new RevisionRecord(newHeader, qrec.Record.Content);
                RevisionCapture revAsCapture = new RevisionCapture(qrec.QueueRowId, remappedRecord);
                captures.Add(revAsCapture);
            }

            return captures;
        }

        public override ulong GetObjectTypeId(IScopedConnection connection, RevisionCapture capture)
        {
            ulong objectTypeId;
            // Types known for this run are answered from the base map; other types go to the
            // cache, so a type missing from the map does not throw here as it does in the base
            // class.
            if (m_objectTypeMap.TryGetValue(capture.Record.Header.ObjectType, out objectTypeId))
            {
                return objectTypeId;
            }
            return m_objectTypeCache.GetObjectTypeId(connection, capture.Record.Header.ObjectType);
        }

        public override void DeleteCaptureRow(IScopedConnection connectionDms, RevisionCapture revisionCapture)
        {
            // The capture row lives in the TMS push queue, so the delete runs on Tray1 and the
            // passed connection is not used.
            IPrivateDataLayer dlTms = PwConnectionSet.TmsConnectionSet.DataLayer;
            IConnectionScope tray1 = PwConnectionSet.TmsConnectionSet.Tray1;
            dlTms.PushQueueDao.Delete(tray1.Connection, revisionCapture.CaptureRowId);
        }

        public override void Enqueue(IScopedConnection connection, RevisionCapture revRecord, string json, Action<ulong?> postprocess)
        {
            ulong obTypeId = GetObjectTypeId(connection, revRecord);
            ScopedTransaction.Process(connection, revRecord, (c, tc, rec) =>
            {
                ulong? entryId = DistributionQueueApi.EnqueueTriggerCaptureProcessing(c, rec, obTypeId);
                // A null entry id leaves the push queue row in place, so the same record is peeked
                // again on a later pass; postprocess is called either way so the caller can track
                // ordinals.
                if (entryId != null)
                {
                    DeleteCaptureRow(c, rec);
                }
                postprocess(entryId);
            });
        }

        private void ProcessProjectAdvertisement(IScopedConnection connectionDms, QueuedRevisionRecord entry, RootSubscriptionEntry crossSubscription)
        {
            IPrivateDataLayer dlDms = PwConnectionSet.DmsConnectionSet.DataLayer;
            IPrivateDataLayer dlTms = PwConnectionSet.TmsConnectionSet.DataLayer;
            IConnectionScope tray1 = PwConnectionSet.TmsConnectionSet.Tray1;

            // Content.Data must be a dictionary holding a Guid string under "PwGuid"; otherwise
            // the cast, the key lookup or the Guid parse throws before the advertisement is
            // deleted.
            Guid pwGuid = new Guid((string) ((IDictionary<string, object>) entry.Record.Content.Data)["PwGuid"]);

            DistributionRecordDaoEntry removeDocEntry = dlDms.DistributionRecordDao.FindLastEntryByGuid(connectionDms, pwGuid, null);
            // The subscription is touched and a change task is queued only when a distribution
            // record already exists for that GUID; otherwise the advertisement is only deleted.
            if (removeDocEntry != null)
            {
                RootSubscriptionEntry touchedEntry = dlTms.SubscriptionDao.TouchSubscription(tray1.Connection, crossSubscription.RowId);
                ulong revision = touchedEntry.UpdateRevision;
                UtcDateTime updateTime = touchedEntry.UpdateTime;
                // The task's revision, time, ordinal and subscription row id all come from the
                // touched subscription entry.
                ulong ordinalNumber = RevisionCapture.ComputeOrdinalNumber(updateTime, revision);
                dlTms.DistributionQueueDao.EnqueueTask(tray1.Connection,
                    DistributionQueueTaskType.SubscriptionChange,
                    entry.RecordRowId,
                    RevisionRecordOrigin.SubscriptionChange,
                    revision,
                    updateTime,
                    ordinalNumber,
                    touchedEntry.RowId,
                    0);
            }
        }
    }
}
