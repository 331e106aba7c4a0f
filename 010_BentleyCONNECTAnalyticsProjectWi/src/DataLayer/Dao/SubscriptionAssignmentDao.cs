/*
 * Holds an immutable entry type and a facade for subscription inheritance work.
 * SubscriptionAssignmentDaoEntry pairs a distribution record id and a subscription id with a
 * published flag, all set once in the constructor. SubscriptionInheritanceDao picks the Oracle or
 * SQL Server implementation once, at construction, and each public method forwards its arguments
 * unchanged to that implementation through the InvokeLoggingErrors wrapper.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using System;
using System.Data.Common;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    /// <summary>
    /// Immutable: the three values are set only by the constructor, since the setters are private.
    /// </summary>
    class SubscriptionAssignmentDaoEntry
    {
        public SubscriptionAssignmentDaoEntry(ulong distRecordId, ulong subscriptionId, bool isPublished)
        {
            IsPublished = isPublished;
            SubscriptionId = subscriptionId;
            DistRecordId = distRecordId;
        }

        public ulong DistRecordId { get; private set; }
        public ulong SubscriptionId { get; private set; }
        public bool IsPublished { get; private set; }
    }

    class SubscriptionInheritanceDao : ISubscriptionInheritanceDao
    {
        private readonly ISubscriptionInheritanceDao m_impl;

        /// <summary>
        /// Any database type other than Oracle, including unknown values, falls back to the SQL
        /// Server implementation.
        /// </summary>
        public SubscriptionInheritanceDao(DatabaseType databaseType)
        {
            ISubscriptionInheritanceDao impl;
            switch (databaseType)
            {
                case DatabaseType.Oracle:
                    impl = new Oracle.SubscriptionInheritanceDaoImpl();
                    break;
                default:
                    impl = new SqlServer.SubscriptionInheritanceDaoImpl();
                    break;
            }
            m_impl = impl;
        }

        /// <summary>
        /// Gives access to the implementation chosen in the constructor; it never changes after
        /// that.
        /// </summary>
        private ISubscriptionInheritanceDao Impl { get { return m_impl; } }

        /// <summary>
        /// Every forwarder evaluates MethodBase.GetCurrentMethod() as an argument outside the
        /// lambda, so the wrapper gets this public method's reflection info rather than the
        /// lambda's, along with the connection.
        /// </summary>
        public void EnqueueSubscriptionChangeTasksFromParentChange(IScopedConnection connection, ulong sourceQueueEntryId, HierarchyType hierarchyType, Guid oldParentGuid, Guid newParentGuid)
        {
            this.InvokeLoggingErrors(connection, System.Reflection.MethodBase.GetCurrentMethod(), () => Impl.EnqueueSubscriptionChangeTasksFromParentChange(connection, sourceQueueEntryId, hierarchyType, oldParentGuid, newParentGuid));
        }

        /// <summary>
        /// Overload that passes separate hierarchy types for the subscription and for inheritance.
        /// </summary>
        public void EnqueueSubscriptionChangeTasksFromParentChange(IScopedConnection connection, ulong sourceQueueEntryId, HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType, Guid oldParentGuid, Guid newParentGuid)
        {
            this.InvokeLoggingErrors(connection, System.Reflection.MethodBase.GetCurrentMethod(), () => Impl.EnqueueSubscriptionChangeTasksFromParentChange(connection, sourceQueueEntryId, subHierarchyType, inheritanceHierarchyType, oldParentGuid, newParentGuid));
        }

        /// <summary>
        /// Combines a parent change with a subscription link change; gotLinked and linkParentGuid
        /// describe the link side.
        /// </summary>
        public void EnqueueSubscriptionChangeTasksFromParentAndSubscriptionLinkChange(IScopedConnection connection, ulong queueEntryId, HierarchyType subHierarchyType, bool gotLinked, Guid linkParentGuid, HierarchyType inheritanceHierarchyType, Guid oldParentGuid, Guid newParentGuid)
        {
            this.InvokeLoggingErrors(connection, System.Reflection.MethodBase.GetCurrentMethod(), () => Impl.EnqueueSubscriptionChangeTasksFromParentAndSubscriptionLinkChange(connection, queueEntryId, subHierarchyType, gotLinked, linkParentGuid, inheritanceHierarchyType, oldParentGuid, newParentGuid));
        }

        /// <summary>
        /// Link change for a single object identified by objectGuid, with no parent change.
        /// </summary>
        public void EnqueueSubscriptionChangeTasksFromSubscriptionLinkChange(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType subHierarchyType, bool gotLinked, Guid linkParentGuid, HierarchyType inheritanceHierarchyType)
        {
            this.InvokeLoggingErrors(connection, System.Reflection.MethodBase.GetCurrentMethod(), () => Impl.EnqueueSubscriptionChangeTasksFromSubscriptionLinkChange(connection, queueEntryId, objectGuid, subHierarchyType, gotLinked, linkParentGuid, inheritanceHierarchyType));
        }

        /// <summary>
        /// Forwards propagation from queueEntryId to the dependants of parentGuid.
        /// </summary>
        public void PropagateSubscriptionChangeTaskToDependants(IScopedConnection connection, ulong queueEntryId, HierarchyType hierarchyType, Guid parentGuid)
        {
            this.InvokeLoggingErrors(connection, System.Reflection.MethodBase.GetCurrentMethod(), () => Impl.PropagateSubscriptionChangeTaskToDependants(connection, queueEntryId, hierarchyType, parentGuid));
        }

        /// <summary>
        /// Same target as the dependants propagation, but for one subscription id.
        /// </summary>
        public void EnqueueGetReferencedTaskToDependants(IScopedConnection connection, ulong sourceQueueEntryId, HierarchyType hierarchyType, Guid parentGuid, ulong subscription)
        {
            this.InvokeLoggingErrors(connection, System.Reflection.MethodBase.GetCurrentMethod(), () => Impl.EnqueueGetReferencedTaskToDependants(connection, sourceQueueEntryId, hierarchyType, parentGuid, subscription));
        }

        /// <summary>
        /// Object-level counterpart of the dependants propagation.
        /// </summary>
        public void PropagateSubscriptionChangeTaskToAnotherObject(IScopedConnection connection, ulong queueEntryId, HierarchyType hierarchyType, Guid objectGuid)
        {
            this.InvokeLoggingErrors(connection, System.Reflection.MethodBase.GetCurrentMethod(), () => Impl.PropagateSubscriptionChangeTaskToAnotherObject(connection, queueEntryId, hierarchyType, objectGuid));
        }

        /// <summary>
        /// Object-level counterpart of EnqueueGetReferencedTaskToDependants.
        /// </summary>
        public void EnqueueGetReferencedTaskToObject(IScopedConnection connection, ulong sourceQueueEntryId, HierarchyType hierarchyType, Guid objectGuid, ulong subscription)
        {
            this.InvokeLoggingErrors(connection, System.Reflection.MethodBase.GetCurrentMethod(), () => Impl.EnqueueGetReferencedTaskToObject(connection, sourceQueueEntryId, hierarchyType, objectGuid, subscription));
        }
    }
}
