/*
 * Declares phase-two handling of distribution tasks, with one method per task kind: trigger
 * captures, subscription changes and subscription activations. Each runs on a caller-supplied
 * connection under a context GUID.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using System;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2
{
    /// <summary>
    /// Phase2 relies on the Phase0 table VDMS_INVENTORY_AUTHORITATIVENESS_QUEUE
    /// to be populated to decide what's removed.
    /// </summary>
    interface IPhaseTwoEventProcessor
    {
        /// <summary>
        /// Unlike activation, trigger-capture and subscription-change handling also receive an
        /// object type cache.
        /// </summary>
        void ProcessTriggerCapture(IScopedConnection connection, DistributionTask task,
            Guid uniqueContext, ObjectTypeCache objectTypeCache);

        void ProcessSubscriptionChange(IScopedConnection connection, DistributionTask task,
            Guid uniqueContext, ObjectTypeCache objectTypeCache);

        void ProcessSubscriptionActivation(IScopedConnection connection, DistributionTask task,
            Guid uniqueContext);
    }
}
