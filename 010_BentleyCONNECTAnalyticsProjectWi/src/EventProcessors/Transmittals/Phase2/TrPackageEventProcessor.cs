/*
 * Routes package records into the Project hierarchy. A trigger capture reads the record's
 * projects_id column, turns it into a project guid and hands the event to the shared
 * primary-object handling with that guid as parent. A subscription change runs the base handling
 * first and then pushes the change down to the package's dependants.
 */
using System;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase1;
using Bentley.Logging;
using Newtonsoft.Json.Linq;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Transmittals.Phase2
{
    internal class TrPackageEventProcessor : TrPhaseTwoEventProcessorAbc
    {
		public TrPackageEventProcessor(HookedTableEntry tableEntry, IPrivateDataLayer privateDataLayer, HierarchyType subscriptionHierarchy)
			: base(tableEntry, privateDataLayer, subscriptionHierarchy)
        {
        }

        public override void ProcessTriggerCapture(IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {
            // The parent comes from the record's own projects_id column and is passed to the base
            // handler as the parent in the Project hierarchy.
            Guid projectGuid = GetProjectGuid(task.Object, uniqueContext, "projects_id");

			HandleEventAsPrimaryObject(connection, task, SubscriptionHierarchy, HierarchyType.Project, projectGuid);
        }

		public override void ProcessSubscriptionChange(IScopedConnection connection, DistributionTask task, Guid uniqueContext, ObjectTypeCache objectTypeCache)
        {
            base.ProcessSubscriptionChange(connection, task, uniqueContext, objectTypeCache);

            // This runs after the base handling and is keyed by the package's own object id in the
            // Project hierarchy, so objects filed beneath it receive the change.
            SubscriptionInheritanceDao.PropagateSubscriptionChangeTaskToDependants(connection, task.QueueEntryId, 
				HierarchyType.Project, task.Object.ObjectId);
        }
    }
}
