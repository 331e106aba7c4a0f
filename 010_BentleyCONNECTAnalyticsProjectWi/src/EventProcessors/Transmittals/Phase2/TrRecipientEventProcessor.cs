/*
 * Phase-two handler for transmittal recipients. A trigger capture is treated as a primary-object
 * event under the Project hierarchy, keyed by the package GUID read from packages_id; subscription
 * events use the base class as is.
 */
using System;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals.Phase2
{
    internal class TrRecipientEventProcessor : TrPhaseTwoEventProcessorAbc
    {
        public TrRecipientEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer, HierarchyType subscriptionHierarchy)
                : base(tableEntry, privateDataLayer, subscriptionHierarchy)
        {
        }

        public override void ProcessTriggerCapture(IScopedConnection connection, DistributionTask task, Guid uniqueContext,
                EventProcessors.Phase1.ObjectTypeCache objectTypeCache)
        {
            // The package GUID, not a project GUID, is the parent key handed to the shared
            // primary-object handler.
            Guid pwPackageGuid = GetPackageGuid(task.Object, uniqueContext, "packages_id");
            HandleEventAsPrimaryObject(connection, task, this.SubscriptionHierarchy, HierarchyType.Project, pwPackageGuid);
        }
    }
}
