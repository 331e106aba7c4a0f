/*
 * Phase-two processor for the transmittal bridge table that does nothing on trigger capture.
 * Subscription change and activation fall back to the base class, which derives event assignments
 * on a change and ignores activation.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2 {
    internal class DmsTransmittalBridgeEventProcessor : PhaseTwoEventProcessorAbc {
        public DmsTransmittalBridgeEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer)
            : base(tableEntry, privateDataLayer) { }

        /// <summary>
        /// With an empty body, capture tasks for this table cause no hierarchy or subscription
        /// calls.
        /// </summary>
        public override void ProcessTriggerCapture(IScopedConnection connection, DistributionTask task, System.Guid uniqueContext, ObjectTypeCache objectTypeCache) { }
    }
}
