/*
 * Gives the Dms variant of the subscription inheritance data access. Every call is handed to a
 * SubscriptionInheritanceDao built for the same DatabaseType, with its arguments unchanged. The
 * one exception is the five-argument EnqueueSubscriptionChangeTasksFromParentChange, which first
 * refuses any hierarchy other than ProjectSpace. The wrapper keeps no state beyond the wrapped
 * instance, so call order and connection handling are whatever the wrapped DAO requires.
 */
using System;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    class DmsSubscriptionInheritanceDao : ISubscriptionInheritanceDao
    {
        /// <summary>
        /// Created once in the constructor and never replaced; every method below delegates to it.
        /// </summary>
        readonly ISubscriptionInheritanceDao m_wrappedDao;

        public DmsSubscriptionInheritanceDao( DatabaseType databaseType )
        {
            m_wrappedDao = new SubscriptionInheritanceDao(databaseType);
        }

        /// <summary>
        /// The check runs before the wrapped DAO is reached, so a rejected request throws
        /// NotSupportedException and nothing is enqueued for it; HierarchyType.ProjectSpace passes
        /// through, and any other value throws.
        /// </summary>
        public void EnqueueSubscriptionChangeTasksFromParentChange(IScopedConnection connection, ulong queueEntryId, HierarchyType hierarchyType, Guid oldParentGuid, Guid newParentGuid)
        {
            if (hierarchyType != HierarchyType.ProjectSpace)
                throw new NotSupportedException("Dms does not support direct per-project subscriptions");

            m_wrappedDao.EnqueueSubscriptionChangeTasksFromParentChange(connection, queueEntryId, hierarchyType, oldParentGuid, newParentGuid);
        }

        /// <summary>
        /// Forwarded with no hierarchy check, so subHierarchyType and inheritanceHierarchyType
        /// accept any value here, unlike the five-argument parent-change overload.
        /// </summary>
        public void EnqueueSubscriptionChangeTasksFromParentAndSubscriptionLinkChange( IScopedConnection connection, ulong queueEntryId, HierarchyType subHierarchyType, bool gotLinked, Guid linkParentGuid, HierarchyType inheritanceHierarchyType, Guid oldParentGuid, Guid newParentGuid )
        {
            m_wrappedDao.EnqueueSubscriptionChangeTasksFromParentAndSubscriptionLinkChange(
                connection, queueEntryId, subHierarchyType, gotLinked, linkParentGuid, inheritanceHierarchyType,
                oldParentGuid, newParentGuid );
        }

        public void EnqueueSubscriptionChangeTasksFromSubscriptionLinkChange( IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType subHierarchyType, bool gotLinked, Guid linkParentGuid, HierarchyType inheritanceHierarchyType )
        {
            m_wrappedDao.EnqueueSubscriptionChangeTasksFromSubscriptionLinkChange(
                connection, queueEntryId, objectGuid, subHierarchyType, gotLinked, linkParentGuid, inheritanceHierarchyType);
        }

        /// <inheritdoc />
        public void EnqueueSubscriptionChangeTasksFromParentChange( IScopedConnection connection, ulong queueEntryId, HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType, Guid oldParentGuid, Guid newParentGuid )
        {
            // This six-argument overload has no ProjectSpace check; only the five-argument
            // overload restricts the hierarchy type.
            m_wrappedDao.EnqueueSubscriptionChangeTasksFromParentChange(connection, queueEntryId, subHierarchyType, inheritanceHierarchyType, oldParentGuid, newParentGuid);
        }

        /// <inheritdoc />
        public void PropagateSubscriptionChangeTaskToDependants( IScopedConnection connection, ulong queueEntryId, HierarchyType hierarchyType, Guid parentGuid )
        {
            m_wrappedDao.PropagateSubscriptionChangeTaskToDependants(connection, queueEntryId, hierarchyType, parentGuid);
        }

        /// <summary>
        /// Pure pass-through; the source queue entry id and subscription value reach the wrapped
        /// DAO untouched.
        /// </summary>
        public void EnqueueGetReferencedTaskToDependants( IScopedConnection connection, ulong sourceQueueEntryId, HierarchyType hierarchyType, Guid parentGuid, ulong subscription )
        {
            m_wrappedDao.EnqueueGetReferencedTaskToDependants(connection, sourceQueueEntryId, hierarchyType, parentGuid, subscription);
        }

        public void PropagateSubscriptionChangeTaskToAnotherObject( IScopedConnection connection, ulong queueEntryId, HierarchyType hierarchyType, Guid objectGuid )
        {
            m_wrappedDao.PropagateSubscriptionChangeTaskToAnotherObject(connection, queueEntryId, hierarchyType, objectGuid);
        }

        /// <summary>
        /// Pure pass-through like the dependants variant, but it targets a single object by
        /// objectGuid instead of the dependants of a parent.
        /// </summary>
        public void EnqueueGetReferencedTaskToObject( IScopedConnection connection, ulong sourceQueueEntryId, HierarchyType hierarchyType, Guid objectGuid, ulong subscription )
        {
            m_wrappedDao.EnqueueGetReferencedTaskToObject(connection, sourceQueueEntryId, hierarchyType, objectGuid, subscription);
        }
    }
}
