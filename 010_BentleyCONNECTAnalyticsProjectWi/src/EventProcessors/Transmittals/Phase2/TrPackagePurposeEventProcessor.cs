/*
 * Handles package purpose records. A trigger capture turns the record's packages_id column into
 * the package guid and gives the event to the shared primary-object handling, with that guid as
 * parent in the Project hierarchy. Subscription changes fall through to the inherited
 * implementation.
 */
using System;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals;
using Bentley.Logging;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals.Phase2
{
    internal class TrPackagePurposeEventProcessor : TrPhaseTwoEventProcessorAbc
	{
		public TrPackagePurposeEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer, HierarchyType subscriptionHierarchy)
			: base(tableEntry, privateDataLayer, subscriptionHierarchy)
		{
		}

		public override void ProcessTriggerCapture(IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
		{
			// projectGuid holds the guid built from packages_id, so the purpose record hangs below
			// its package rather than a project.
			Guid projectGuid = GetPackageGuid(task.Object, uniqueContext, "packages_id");

			HandleEventAsPrimaryObject(connection, task, SubscriptionHierarchy, HierarchyType.Project, projectGuid);
		}
	}
}
