/*
 * Runs one pass of object inventory over the hooked tables that need triggers. Each table's
 * inventory processor is run, unless its stored status already marks it completed. Only one table
 * that already has an unfinished status record is allowed to run per pass. The pass reports the
 * inventory complete when no table that ran reported unfinished work, and it logs overall progress
 * otherwise.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase0 {

    using System.Collections.Generic;
    using System.Linq;
    using System.Reflection;

    using DataLayer;
    using DataLayer.Connection;
    using DataLayer.Dto;
    using DataLayer.Tables;
    using UploadClient;

    internal class ObjectInventoryProcessorLauncher {

        private IPrivateDataLayer PrivateDataLayer { get; set; }

        private readonly HookedTableCollection m_hookedTableCollection;

        public ObjectInventoryProcessorLauncher(IPrivateDataLayer privateDataLayer, HookedTableCollection hookedTableCollection)
        {
            PrivateDataLayer = privateDataLayer;
            // Tables with NeededTriggers equal to None are left out for the whole lifetime of this
            // launcher.
            m_hookedTableCollection =
                new HookedTableCollection(hookedTableCollection.All.Where(e => e.TableInfo.NeededTriggers != RequiredTriggers.None));
        }

        public void RunOnConnection(IScopedConnection connection, uint batchSize, RepositoryInfo repoInfo, IDictionary<string, ulong> objectTypeMap, out bool inventoryComplete)
        {
            // Maps object type ids to a completed flag; types with no status row are absent from
            // the map.
            var knownObjectsStatus = PrivateDataLayer.ObjectInventoryStatusDao.GetIsCompletedForKnownObjects(connection);

            uint complete = 0;
            bool seenKnownEmpty = false;
            bool notAllKnown = false;

            foreach (var hookedTable in m_hookedTableCollection.All) {
                bool isKnown;
                // The indexer throws if a table's object type is missing from objectTypeMap.
                // isKnownKey tells whether a status row exists, and isKnown is false both for an
                // absent key and for a stored false.
                var isKnownKey = knownObjectsStatus.TryGetValue(objectTypeMap[hookedTable.ObjectType], out isKnown);
                if (isKnown) { continue; }
                // Example: types A and B have unfinished status rows and C has none. A runs and
                // reports unfinished, which sets seenKnownEmpty, so B is skipped, but C still runs
                // in the same pass.
                if (isKnownKey && seenKnownEmpty) { continue; }

                notAllKnown = true;
                {
                    var hookedTableProcessor = hookedTable.CreateObjectInventoryProcessor(PrivateDataLayer);
                    bool completeRemark;
                    hookedTableProcessor.RunOnConnection(connection, batchSize, repoInfo.RepositoryId, objectTypeMap, out completeRemark);

                    // complete counts the tables whose run reported unfinished work, not the
                    // finished ones.
                    if (!completeRemark) {
                        ++complete;
                        if (isKnownKey) {
                            seenKnownEmpty = true;
                        }
                    }
                }
            }
            // Progress is read and logged only when some table ran and at least one was left
            // unfinished.
            if (notAllKnown && complete > 0) {
                var progress = PrivateDataLayer.ObjectInventoryStatusDao.GetProgress(connection);
                this.GetLogger(MethodBase.GetCurrentMethod()).info("[{0}] Object inventory progress: {1} / {2}", connection.GetDbName(), progress.Item1, progress.Item2);
            }

            // This is true when nothing ran, because every table was already completed, or when
            // every table that ran reported completion.
            inventoryComplete = (complete == 0);
        }

    }
}
