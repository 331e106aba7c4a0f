/*
 * Runs one processing pass over a connection set that holds a Dms connection set and possibly a
 * Tms connection set. RunOnConnection builds an instance and calls Run, which wraps the work in
 * InvokeLoggingErrors. When a Tms set is present, the transmittal processor runs first. The Dms
 * processor then runs with an extra bridge table and a phase-two table source tied to the Tms
 * repository. With no Tms set, only a plain Dms processor runs. The resulting flag is true only
 * when every processor that ran reports no work left for now.
 */
using System.Reflection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors {
    class DualConnectionEventProcessor {
        public IPwConnectionSet PwConnectionSet { get; private set; }
        /// <summary>
        /// Passed unchanged to every processor created in Run as its batch size.
        /// </summary>
        uint BatchSize { get; set; }

        protected DualConnectionEventProcessor(IPwConnectionSet pwConnectionSet,uint batchSize) {
            this.PwConnectionSet = pwConnectionSet;
            this.BatchSize = batchSize;
        }
        /// <summary>
        /// outOfJobForNow is false while any processor still has work, so the caller can decide
        /// whether to call again.
        /// </summary>
        public static void RunOnConnection(IPwConnectionSet pwConnectionSet,bool runDmsAudutTrail, uint batchSize,out bool outOfJobForNow) {
            var p = new DualConnectionEventProcessor(pwConnectionSet,batchSize);
            p.Run(out outOfJobForNow,runDmsAudutTrail);
        }
        /// <summary>
        /// runDms and runTms default to true. A skipped side counts as done, so turning both off
        /// yields true. runTms is ignored when there is no Tms connection set.
        /// </summary>
        public void Run(out bool outOfJobForNow ,bool runDmsAudutTrail ,bool runDms=true, bool runTms=true) {
            outOfJobForNow= this.InvokeLoggingErrors(MethodBase.GetCurrentMethod(),
                                    () => {
                                        bool okDms;
                        if(this.PwConnectionSet.TmsConnectionSet!=null) {
                                            bool okTms;
                                            if(runTms) {
                                                // The transmittal processor runs with every phase in
                                                // scope and only on the Tms connection set.
                                                var tmsProc=new Transmittals.TrEventProcessor(this.PwConnectionSet.TmsConnectionSet, BatchSize, MultiPhaseEventProcessorBase.ScopeFlags.IncludeEverything);
                                                tmsProc.Execute(out okTms);
                                            }
                                            else{
                                                okTms= true;
                                            }
                                            if(runDms) {
                                                // Audit-trail tables are added to the Dms features
                                                // only when runDmsAudutTrail is set.
                                                var optionals2 = DmsOptionalFeatures.None | (runDmsAudutTrail ? DmsOptionalFeatures.AuditTrailTables : 0);
                                                // Unlike the Dms-only path below, this processor
                                                // also receives the bridge table collection and the
                                                // Tms-on-Dms phase-two table source. Both are passed
                                                // as method groups, so the processor decides when to
                                                // call them.
                                                var proc2 = new Dms.EventProcessor (this.PwConnectionSet.DmsConnectionSet, BatchSize, optionals2, MultiPhaseEventProcessorBase.ScopeFlags.IncludeEverything,
                                                    this.GetBridgeTableCollection, this.ExtraPhaseTwoTableSource);
                                                proc2.Execute(out okDms);
                                            }
                                            else {
                                                okDms = true;
                                            }

                            // Both processors have already executed before the flags are combined.
                            // A Tms pass that still has work does not stop the Dms pass from
                            // running.
                            return okDms && okTms;
                        }
                                        else {
                            if(!runDms) {
                                return true;
                            }
                            // With no Tms set, the Dms processor gets neither bridge tables nor an
                            // extra phase-two source.
                            var optionals = runDmsAudutTrail ? DmsOptionalFeatures.AuditTrailTables : DmsOptionalFeatures.None;

                            var proc1 = new Dms.EventProcessor(this.PwConnectionSet.DmsConnectionSet, BatchSize, optionals, MultiPhaseEventProcessorBase.ScopeFlags.IncludeEverything);
                            proc1.Execute(out okDms);
                            return okDms;
                                        }
                                    }
                               );
        }


        /// <summary>
        /// Reads the Tms repository info once over its Tray1 connection, then hands TmsOnDms a
        /// closure that returns that repository's id. It dereferences TmsConnectionSet, which is
        /// only passed to the processor in Run's Tms branch.
        /// </summary>
        private HookedTableCollection ExtraPhaseTwoTableSource()
        {
            var ri = this.PwConnectionSet.TmsConnectionSet.DataLayer.RepositoryInfoDao.GetRepositoryInfo(this.PwConnectionSet.TmsConnectionSet.Tray1.Connection);
            return HookedTableCollection.TmsOnDms(() => ri.RepositoryId);
        }

        /// <summary>
        /// Phase-one factory for the bridge table. It ignores the given data layer and builds the
        /// processor from the whole connection set, which carries both the Dms and the Tms sets.
        /// </summary>
        private IPhaseOneEventProcessor CreatePhaseOneProcessorFn(HookedTableEntry entry, IPrivateDataLayer dataLayer) {
            return new DmsTmsBridgePhaseOneEventProcessor(entry, this.PwConnectionSet);
        }
        private HookedTableCollection GetBridgeTableCollection() {
            // A single pseudo-table matched by the %bridge_to_tms% pattern, with object type
            // ProjectWise.TransmittalBridge. Phase two uses DmsTransmittalBridgeEventProcessor,
            // and phase one goes through CreatePhaseOneProcessorFn.
            var tableSet = new[] {
                new HookedTableEntry(new HookedTable("%bridge_to_tms%",new string[0],false,false,RequiredTriggers.None,StoredProcedureType.None,null,false,false,true,false,null,true,null,null),"ProjectWise.TransmittalBridge",
                    (tabInfo,api )=>new DmsTransmittalBridgeEventProcessor(tabInfo,api), null) {
                        CreatePhaseOneProcessorFn =this.CreatePhaseOneProcessorFn
                }
            };
            return new HookedTableCollection(tableSet);
        }
    }
}
