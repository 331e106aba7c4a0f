/*
 * Drives the multi-phase event pipeline for one connection set. Execute first ensures the object
 * type records exist and reads the repository info. It then runs two branches in parallel. One
 * branch runs phase one on Tray2. The other runs, on Tray1, inventory, subscription activation,
 * phase two, phase three and garbage collection in that order, each gated by a ScopeFlags bit.
 * Each step reports whether it has run out of work for now, and Execute returns true only if both
 * branches do. Phase two may use a table collection different from the one used for type mapping,
 * inventory and phase one.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Threading.Tasks;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.GarbageCollection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase0;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase3;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors {
    public class MultiPhaseEventProcessorBase
    {
        /// <summary>
        /// Bits select which steps Execute runs. IncludeEverything combines all the individual bits
        /// listed here.
        /// </summary>
        [Flags]
        public enum ScopeFlags {
            IncludePhaseOne = 0x1,
            IncludePhaseTwo = 0x2,
            IncludePhaseThree = 0x4,
            IncludeInventory = 0x8,
            IncludeSubscriptionActivation = 0x20,
            IncludeGarbageCollection = 0x40,
            IncludeEverything = IncludePhaseOne | IncludePhaseTwo | IncludePhaseThree | IncludeInventory | IncludeSubscriptionActivation | IncludeGarbageCollection
        }
        public uint BatchSize { get; private set; }
        internal HookedTableCollection TableCollection { get; private set; }
        /// <summary>
        /// Maps object types to phase-two handlers. It can differ from TableCollection, for example
        /// when extra tables are supplied for phase two.
        /// </summary>
        internal HookedTableCollection PhaseTwoTableCollection { get; private set; }
        internal IConnectionSet ConnectionSet { get; set; }
        public ScopeFlags Scope { get; private set; }

        /// <summary>
        /// Uses the same collection for phase two as for every other step.
        /// </summary>
        internal MultiPhaseEventProcessorBase(HookedTableCollection tableCollection,IConnectionSet connectionSet,uint batchSize,ScopeFlags scope)
            :this(tableCollection,tableCollection,connectionSet,batchSize,scope)
        {
        }
        internal MultiPhaseEventProcessorBase (HookedTableCollection tableCollection, HookedTableCollection phaseTwoTableCollection, IConnectionSet connectionSet, uint batchSize, ScopeFlags scope)
        {
            this.BatchSize = batchSize;
            this.TableCollection = tableCollection;
            this.PhaseTwoTableCollection = phaseTwoTableCollection;
            this.ConnectionSet = connectionSet;
            this.Scope = scope;
        }
        public void Execute(out bool outOfJobForNow)
        {
            var dataLayer = this.ConnectionSet.DataLayer;
            var tray1 = this.ConnectionSet.Tray1;
            var tray2 = this.ConnectionSet.Tray2;
            // Runs on Tray1 before the branches start, so both branches share one map from object
            // type name to ulong value.
            var objectTypeMap =dataLayer.ObjectTypesDao.EnsureObjectTypeRecords(tray1.Connection, this.TableCollection);
            var repoInfo = dataLayer.RepositoryInfoDao.GetRepositoryInfo(tray1.Connection);
            // Each branch writes only its own flag. Parallel.Invoke returns only after both
            // branches finish, so both flags are set before they are combined below.
            bool phaseOneComplete = false;
            bool otherPhasesComplete = false;
            Parallel.Invoke(()=>
            {
                bool ok = true;
                if (Scope.HasFlag(ScopeFlags.IncludePhaseOne))
                {
                    RunPhaseOne(tray2, repoInfo, objectTypeMap, out ok);
                }
                // When phase one is out of scope, ok stays true and this branch counts as
                // complete.
                phaseOneComplete = ok;
            },
                ()=>
                {
                    bool ok = true;
                    if (Scope.HasFlag(ScopeFlags.IncludeInventory))
                    {
                        RunInventory(tray1,objectTypeMap, out ok);
                    }
                    // If inventory reports it still has work or fails, the Tray1 branch stops
                    // early. Subscription activation, phases two and three and garbage collection
                    // are then skipped for this pass.
                    if (!ok)
                    {
                        otherPhasesComplete = false;
                        return;
                    }
                    bool okSubs = true;
                    if (Scope.HasFlag(ScopeFlags.IncludeSubscriptionActivation))
                    {
                        InitiateSubscriptionActivation(tray1, out okSubs);
                    }
                    bool okTwo = true;
                    if (Scope.HasFlag(ScopeFlags.IncludePhaseTwo))
                    {
                        RunPhaseTwo(tray1, repoInfo, objectTypeMap, out okTwo);
                    }
                    bool okThree = true;
                    if (Scope.HasFlag(ScopeFlags.IncludePhaseThree))
                    {
                        RunPhaseThree(tray1, out okThree);
                    }
                    bool okGc = true;
                    if (Scope.HasFlag(ScopeFlags.IncludeGarbageCollection))
                    {
                        RunGarbageCollection(tray1, out okGc);
                    }
                    // Same as okTwo && okThree && okGc && okSubs. For example, if one root
                    // subscription was queued, okSubs is false and the branch reports work
                    // remaining even when every phase finished.
                    otherPhasesComplete = (!okTwo || !okThree || !okGc) ? false : okSubs;
                });
            outOfJobForNow = otherPhasesComplete && phaseOneComplete;
        }
        

        /// <summary>
        /// Wraps the inventory launcher in InvokeLoggingErrors on the tray's connection. It
        /// re-reads the repository info on that connection instead of using the value read in
        /// Execute.
        /// </summary>
        private void RunInventory(IConnectionScope connTray,IDictionary<string,ulong> objectTypeMap,out bool inventoryComplete)
        {
            var dataLayer = this.ConnectionSet.DataLayer;
            inventoryComplete = this.InvokeLoggingErrors(connTray.Connection, MethodBase.GetCurrentMethod(),
                () =>
                {
                    var invLauncher = new ObjectInventoryProcessorLauncher(dataLayer, TableCollection);
                    var repoInfo = dataLayer.RepositoryInfoDao.GetRepositoryInfo(connTray.Connection);
                    bool retOk;
                    invLauncher.RunOnConnection(connTray.Connection, BatchSize, repoInfo, objectTypeMap, out retOk);
                    return retOk;
                });
        }
        private void RunPhaseOne(IConnectionScope connTray, RepositoryInfo repoInfo,IDictionary<string,ulong> objectTypeMap,out bool outOfJobForNow)
        {
            var phaseOne = new PhaseOneProcessorLauncher(this.ConnectionSet.DataLayer, this.TableCollection);
            phaseOne.RunOnConnection(connTray.Connection, BatchSize, repoInfo, objectTypeMap,out outOfJobForNow);
        }
        /// <summary>
        /// Marks root subscriptions ready inside Connection.Process and queues one
        /// SubscriptionActivation task for each. Each task points at the latest distribution record
        /// for the root's GUID at the root's computed ordinal. Any queued task makes the result
        /// false, because those tasks are new work. With no ready roots, the result is true.
        /// </summary>
        public void InitiateSubscriptionActivation(IConnectionScope connTray, out bool outOfJobForNow) {
            outOfJobForNow = connTray.Connection.Process(  (trConn, trClose) =>
            {
                var dataLayer = this.ConnectionSet.DataLayer;
                List<RootSubscriptionEntry> startingObjects = dataLayer.SubscriptionDao.SetRootSubscriptionsReady(trConn);
                bool retOk = true;
                foreach (var root in startingObjects) {
                    var distRecordDao = dataLayer.DistributionRecordDao;
                    var distQueue = dataLayer.DistributionQueueDao;
                    // The ordinal combines the root's update time and revision. The same value
                    // bounds the record lookup and is stored on the queued task.
                    ulong ordinalNumber = RevisionCapture.ComputeOrdinalNumber(root.UpdateTime, root.UpdateRevision);
                    var distRec = distRecordDao.FindLastEntryByGuid(trConn, root.RootObjectGuid, ordinalNumber);
                    // The task is marked Synthetic, uses the root's RowId, and passes the found
                    // record id in two argument positions.
                    distQueue.EnqueueTask(trConn, DistributionQueueTaskType.SubscriptionActivation, distRec.DistRecordId, RevisionRecordOrigin.Synthetic,
                        root.UpdateRevision, UtcDateTime.Now, ordinalNumber, root.RowId, distRec.DistRecordId);
                    retOk = false;
                }
                return retOk;
            });
        }
        /// <summary>
        /// Phase two runs only when GetCompleteUnionOrdinal reports data for all tables. It then
        /// processes up to latestOrdinal. Without data, the step counts as having no work.
        /// </summary>
        private void RunPhaseTwo(IConnectionScope connTray, RepositoryInfo repoInfo,IDictionary<string, ulong> objectTypeMap, out bool outOfJobForNow) {
            var dataLayer = this.ConnectionSet.DataLayer;
            ulong latestOrdinal;
            bool hasData = dataLayer.ObjectInventoryStatusDao.GetCompleteUnionOrdinal( connTray.Connection, objectTypeMap, this.TableCollection.All,out latestOrdinal);
            if (!hasData) {
                outOfJobForNow = true;
                return;
            }
            // Object types are matched ignoring case. A duplicate object type makes ToDictionary
            // throw, and an unknown type passed to the lookup below throws KeyNotFoundException.
            var dict = this.PhaseTwoTableCollection.All.ToDictionary(x => x.ObjectType, x => x, StringComparer.InvariantCultureIgnoreCase);
            
            var phaseTwo = new PhaseTwoProcessorLauncher(dataLayer, s => dict[s]);
            phaseTwo.RunOnConnection(connTray.Connection, BatchSize, repoInfo,latestOrdinal,out outOfJobForNow);
        }
        /// <summary>
        /// Runs phase three on the tray's connection with the shared batch size.
        /// </summary>
        private void RunPhaseThree(IConnectionScope connTray,out bool outOfJobForNow) {
            var api = this.ConnectionSet.DataLayer;
            var phaseThree = new PhaseThreeProcessorLauncher(api);
            phaseThree.RunOnConnection(connTray.Connection, this.BatchSize, out outOfJobForNow);
        }
        
        /// <summary>
        /// Runs garbage collection on the tray's connection with the shared batch size. Its flag is
        /// the last one combined in Execute.
        /// </summary>
        private void RunGarbageCollection(IConnectionScope connTray,out bool outOfJobForNow) {
            var api = this.ConnectionSet.DataLayer;
            var gcLaucher = new GarbageCollectorLauncher(api);
            gcLaucher.RunOnConnection(connTray.Connection, this.BatchSize, out outOfJobForNow);
        }
    }
}
