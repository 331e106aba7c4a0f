/*
 * Provides the DMS form of event-assignment data access by delegating to an EventAssignmentDao
 * built for the same database type. Nearly every call goes straight to that wrapped object with
 * the same arguments, and its return values and out parameters come back unchanged, so database
 * behaviour, call order and connection use are those of the wrapped DAO. Five overloads throw
 * NotSupportedException instead. Each of them has a sibling overload that also takes an
 * inheritance hierarchy type, and that sibling is forwarded, so callers must use that form. The
 * class keeps no state besides the wrapped instance.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    /// <summary>
    /// Implements IEventAssignmentDao as a wrapper, so it can stand in wherever the interface is
    /// expected while restricting which overloads may be used.
    /// </summary>
    class DmsEventAssignmentDao : IEventAssignmentDao
    {
        /// <summary>
        /// Set once in the constructor and never replaced; every forwarded call runs on this one
        /// instance.
        /// </summary>
        private readonly IEventAssignmentDao m_wrappedDao;

        /// <summary>
        /// The database type is passed unchanged to EventAssignmentDao, which therefore decides any
        /// Oracle or SQL Server differences; this class adds none.
        /// </summary>
        public DmsEventAssignmentDao(DatabaseType databaseType)
        {
            m_wrappedDao = new EventAssignmentDao(databaseType);
        }

        /// <summary>
        /// noEventsLeft is assigned only by the wrapped call, which C# requires to assign it before
        /// returning normally.
        /// </summary>
        public void PurgePublishedEventsNotInQueue(IScopedConnection connection, ulong distRecordId, out bool noEventsLeft)
        {
            m_wrappedDao.PurgePublishedEventsNotInQueue(connection, distRecordId, out noEventsLeft);
        }

        public void MoveEventsToAnotherSubscription(IScopedConnection connection, ulong fromSubscription, ulong toSubscription)
        {
            m_wrappedDao.MoveEventsToAnotherSubscription(connection, fromSubscription, toSubscription);
        }

        /// <summary>
        /// The new id returned by the wrapped DAO is handed back as is; this wrapper does no
        /// validation or defaulting of the source fields.
        /// </summary>
        public ulong RecordEvent(IScopedConnection connection, ulong distRecordId, ulong subscrId, bool ispublished, RevisionRecordOrigin eventorigin, ulong sourcerecord, ulong sourcerevision, UtcDateTime sourcetimestamp)
        {
            return m_wrappedDao.RecordEvent(connection, distRecordId, subscrId, ispublished, eventorigin, sourcerecord, sourcerevision, sourcetimestamp);
        }

        public List<EventAssignmentDaoEntry> IntroduceReferencedObjectToDonorSubscriptions(IScopedConnection connection, ulong queueEntryId,
            HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType, Guid donorObjGuid, HierarchyType acceptorHierarchy, Guid acceptorObjGuid)
        {
            return m_wrappedDao.IntroduceReferencedObjectToDonorSubscriptions(connection, queueEntryId, subHierarchyType, inheritanceHierarchyType, donorObjGuid, acceptorHierarchy, acceptorObjGuid);
        }

        /// <summary>
        /// This overload takes one hierarchy type where the forwarded overload above takes separate
        /// sub-hierarchy and inheritance types; in this wrapper the single-type form always throws
        /// and touches no database state.
        /// </summary>
        public List<EventAssignmentDaoEntry> IntroduceReferencedObjectToDonorSubscriptions(IScopedConnection connection, ulong queueEntryId, HierarchyType hierarchyType, Guid donorObjGuid, HierarchyType acceptorHierarchy, Guid acceptorObjGuid)
        {
            throw new NotSupportedException("Dms does not support direct per-project subscriptions");
        }

        public void DeriveFromSubscriptionChangeTaskOntoObject(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType hierarchyType)
        {
            m_wrappedDao.DeriveFromSubscriptionChangeTaskOntoObject(connection, queueEntryId, objectGuid, hierarchyType);
        }

        public void DeriveFromSubscriptionChangeTaskOntoSelfAndChildren(IScopedConnection connection, ulong queueEntryId, Guid parentGuid, HierarchyType hierarchyType)
        {
            m_wrappedDao.DeriveFromSubscriptionChangeTaskOntoSelfAndChildren(connection, queueEntryId, parentGuid, hierarchyType);
        }

        public void DeriveFromSubscriptionChangeTask(IScopedConnection connection, ulong queueEntryId)
        {
            m_wrappedDao.DeriveFromSubscriptionChangeTask(connection, queueEntryId);
        }

        /// <summary>
        /// Three overloads share this name: this one and the objectGuid overload below are
        /// forwarded, while the one with a single hierarchy type throws.
        /// </summary>
        public void DeriveFromUnaffectedCurrentHierachy(IScopedConnection connection, ulong queueEntryId, HierarchyType subHierarchyType, bool gotLinked, Guid linkParentGuid, HierarchyType inheritanceHierarchyType, Guid oldParentGuid, Guid newParentGuid)
        {
            m_wrappedDao.DeriveFromUnaffectedCurrentHierachy(connection, queueEntryId, subHierarchyType, gotLinked, linkParentGuid, inheritanceHierarchyType, oldParentGuid, newParentGuid);
        }

        public void DeriveFromUnaffectedCurrentHierachyWhenLnkChanges(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType)
        {
            m_wrappedDao.DeriveFromUnaffectedCurrentHierachyWhenLnkChanges(connection, queueEntryId, objectGuid, subHierarchyType, inheritanceHierarchyType);
        }

        public void DeriveFromUnaffectedCurrentHierachy(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType, Guid oldParentGuid, Guid newParentGuid)
        {
            m_wrappedDao.DeriveFromUnaffectedCurrentHierachy(connection, queueEntryId, objectGuid, subHierarchyType, inheritanceHierarchyType, oldParentGuid, newParentGuid);
        }

        /// <summary>
        /// Rejected for the same reason as the other single-hierarchy overloads; use the overload
        /// above that adds an inheritance hierarchy type.
        /// </summary>
        public void DeriveFromUnaffectedCurrentHierachy(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType hierarchyType, Guid oldParentGuid, Guid newParentGuid)
        {
            throw new NotSupportedException("Dms does not support direct per-project subscriptions");
        }

        /// <summary>
        /// Takes a subscription hierarchy type instead of the sub-hierarchy and inheritance pair;
        /// the pair form directly below is the supported one.
        /// </summary>
        public List<EventAssignmentDaoEntry> DeriveFromCurrentHierachyOfDescendants(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType ownHierarchyType, HierarchyType subscriptionHierarchyType)
        {
            throw new NotSupportedException("Dms does not support direct per-project subscriptions");
        }

        public List<EventAssignmentDaoEntry> DeriveFromCurrentHierachyOfDescendants(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType ownHierarchyType, HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType)
        {
            return m_wrappedDao.DeriveFromCurrentHierachyOfDescendants(connection, queueEntryId, objectGuid, ownHierarchyType, subHierarchyType, inheritanceHierarchyType);
        }

        public List<EventAssignmentDaoEntry> DeriveFromCurrentHierachyOfChildren(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType ownHierarchyType, HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType)
        {
            return m_wrappedDao.DeriveFromCurrentHierachyOfChildren(connection, queueEntryId, objectGuid, ownHierarchyType, subHierarchyType, inheritanceHierarchyType);
        }

        /// <summary>
        /// Like the descendants variant, only the overload with sub-hierarchy and inheritance types
        /// is supported here; this one throws before doing any work.
        /// </summary>
        public List<EventAssignmentDaoEntry> DeriveFromCurrentHierachyOfChildren(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType ownHierarchyType, HierarchyType subscriptionHierarchyType)
        {
            throw new NotSupportedException("Dms does not support direct per-project subscriptions");
        }

        public void DeriveFromCurrentHierachy(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType)
        {
            m_wrappedDao.DeriveFromCurrentHierachy(connection, queueEntryId, objectGuid, subHierarchyType, inheritanceHierarchyType);
        }

        /// <summary>
        /// Throws without calling the wrapped DAO; callers must pass both hierarchy types to the
        /// overload above.
        /// </summary>
        public void DeriveFromCurrentHierachy(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType hierarchyType)
        {
            throw new NotSupportedException("Dms does not support direct per-project subscriptions");
        }
        /// <summary>
        /// maxRecords is passed through unchanged, so any limit or handling of zero is decided by
        /// the wrapped DAO.
        /// </summary>
        public List<EventAssignmentDaoEntry> SelectUnpublishedAssignments(IScopedConnection connection, ulong subscriptionId, uint maxRecords)
        {
            return m_wrappedDao.SelectUnpublishedAssignments(connection, subscriptionId, maxRecords);
        }

        /// <summary>
        /// The boolean result of the wrapped DAO is returned without change.
        /// </summary>
        public bool SetPublished(IScopedConnection connection, ulong eventId)
        {
            return m_wrappedDao.SetPublished(connection, eventId);
        }

        public EventAssignmentDaoEntry LoadEntryById(IScopedConnection connection, ulong eventId)
        {
            return m_wrappedDao.LoadEntryById(connection, eventId);
        }

        public List<EventAssignmentDaoEntry> SelectAssignments(IScopedConnection connection, ulong distRecordId)
        {
            return m_wrappedDao.SelectAssignments(connection, distRecordId);
        }

        /// <summary>
        /// A null result from the wrapped DAO is returned to the caller as null; this wrapper never
        /// replaces it with a default.
        /// </summary>
        public ulong? RecordSubscriptionEvent(IScopedConnection connection, ulong distRecordId, ulong subscrId)
        {
            return m_wrappedDao.RecordSubscriptionEvent(connection, distRecordId, subscrId);
        }
    }
}
