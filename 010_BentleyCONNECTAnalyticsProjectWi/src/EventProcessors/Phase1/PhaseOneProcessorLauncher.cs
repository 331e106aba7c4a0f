/*
 * Runs one phase-one pass over every hooked table whose table exists. It derives an ordinal limit
 * from the repository's next revision and its current time plus 100 ms. It then asks the inventory
 * status store which object types are effectively empty below that limit, and skips those. Each
 * remaining table's phase-one processor runs with the limit, and the per-table "out of job"
 * remarks are combined so that a single table with work left makes the whole pass report work
 * left.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1 {
    using System;
    using System.Collections.Generic;
    using System.Linq;

    using DataLayer;
    using DataLayer.Dto;
    using DataLayer.Tables;
    using DataLayer.Connection;
    using UploadClient;

    internal class PhaseOneProcessorLauncher {

        public IPrivateDataLayer PrivateDataLayer { get; private set; }

        private readonly HookedTableCollection m_hookedTableCollection;

        public PhaseOneProcessorLauncher(IPrivateDataLayer privateDataLayer, HookedTableCollection hookedTableCollection)
        {
            PrivateDataLayer = privateDataLayer;
            // Tables flagged MissingTable never get a processor from this launcher.
            m_hookedTableCollection =
                new HookedTableCollection(hookedTableCollection.All.Where(t0 => !t0.TableInfo.MissingTable));
        }

        // returns 'outOfJobForNow = true' only if 'outOfJobForNow = true' is returned by all individual
        // tables, otherwise, 'outOfJobForNow = false'
        public void RunOnConnection(
            IScopedConnection connection, uint batchSize, RepositoryInfo repoInfo, IDictionary<string, ulong> objectTypeMap, out bool outOfJobForNow)
        {
            var repositoryId = repoInfo.RepositoryId;
            var dbTimeZone = repoInfo.DbTimeZone;
            // Capture begins at the revision after the last one the repository reports.
            var startRevision = repoInfo.CurrentRevision + 1;

            // The 100 ms margin puts the limit slightly past the repository's current time before
            // it becomes an ordinal number.
            var utcLimit = new UtcDateTime(repoInfo.CurrentTime.Value + TimeSpan.FromMilliseconds(100));
            var ordinalLimit = RevisionCapture.ComputeOrdinalNumber(utcLimit, startRevision);

            // ordinalLimit - 1 makes the bound inclusive of the last ordinal just below the limit.
            // The result is a set of object type ids that the loop skips.
            var effectivelyEmpty = 
                PrivateDataLayer.ObjectInventoryStatusDao.RecordMaxUnionOrdinalsForEmptyTables(
                    connection, objectTypeMap, m_hookedTableCollection.All, ordinalLimit - 1);

            // Starts true, so a pass in which every table is skipped as effectively empty reports
            // outOfJobForNow = true.
            bool seenActual = true;

            foreach (var hookedTable in m_hookedTableCollection.All) {
                if (effectivelyEmpty.Contains(objectTypeMap[hookedTable.ObjectType])) { continue; }

                var hookedTableProcessor = hookedTable.CreatePhaseOneProcessor(PrivateDataLayer);

                bool outOfJobForNowRemark;
                hookedTableProcessor.RunOnConnection(connection, 
                    batchSize, ordinalLimit, repositoryId, dbTimeZone, objectTypeMap, out outOfJobForNowRemark);

                if (!outOfJobForNowRemark) {
                    seenActual = false;
                }
            }
            // A single table reporting false is enough to leave this false, whatever the other
            // tables reported.
            outOfJobForNow = seenActual;
        }
    }
}
