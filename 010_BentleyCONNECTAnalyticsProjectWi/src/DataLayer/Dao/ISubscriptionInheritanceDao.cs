/*
 * Declares operations that enqueue or propagate subscription-change and get-referenced tasks when
 * an object's parent or subscription link changes. Each takes the id of the queue entry that
 * started the work and one or two hierarchy types, and a parent change arrives as an old and a new
 * parent GUID. The Propagate and EnqueueGetReferenced methods come in pairs that fan work out
 * either to the dependants of a parent GUID or to a single object GUID. The get-referenced forms
 * also carry a subscription id.
 */
using System;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    interface ISubscriptionInheritanceDao
    {
        void EnqueueSubscriptionChangeTasksFromParentChange(IScopedConnection connection,
            ulong queueEntryId, HierarchyType hierarchyType,
            Guid oldParentGuid, Guid newParentGuid);

        void EnqueueSubscriptionChangeTasksFromParentAndSubscriptionLinkChange(IScopedConnection connection,
            ulong queueEntryId, HierarchyType subHierarchyType, bool gotLinked, Guid linkParentGuid, 
            HierarchyType inheritanceHierarchyType, Guid oldParentGuid, Guid newParentGuid);

        void EnqueueSubscriptionChangeTasksFromSubscriptionLinkChange(IScopedConnection connection,
            ulong queueEntryId, Guid objectGuid, HierarchyType subHierarchyType, bool gotLinked, Guid linkParentGuid,
            HierarchyType inheritanceHierarchyType);

        /// <summary>
        /// Overload of the parent-change method that takes separate hierarchy types for
        /// subscriptions and for inheritance.
        /// </summary>
        void EnqueueSubscriptionChangeTasksFromParentChange(IScopedConnection connection,
            ulong queueEntryId, HierarchyType subHierarchyType,
            HierarchyType inheritanceHierarchyType,
            Guid oldParentGuid, Guid newParentGuid);

        void PropagateSubscriptionChangeTaskToDependants(IScopedConnection connection,
            ulong queueEntryId, HierarchyType hierarchyType, Guid parentGuid);

        void EnqueueGetReferencedTaskToDependants(IScopedConnection connection,
            ulong sourceQueueEntryId, HierarchyType hierarchyType, Guid parentGuid,
            ulong subscription);

        void PropagateSubscriptionChangeTaskToAnotherObject(IScopedConnection connection,
            ulong queueEntryId, HierarchyType hierarchyType, Guid objectGuid);

        void EnqueueGetReferencedTaskToObject(IScopedConnection connection,
            ulong sourceQueueEntryId, HierarchyType hierarchyType, Guid objectGuid,
            ulong subscription);
    }
}
