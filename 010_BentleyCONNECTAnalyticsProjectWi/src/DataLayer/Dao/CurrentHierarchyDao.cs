using System;
using System.Collections.Generic;
using System.Reflection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.SqlServer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    /// <summary>
    /// See DB_CurrentHierarchy.sql.
    /// </summary>
    class CurrentHierarchyDao: ICurrentHierarchyDao
    {
        private readonly ICurrentHierarchyDao m_impl;

        public CurrentHierarchyDao(DatabaseType databaseType)
        {
            m_impl = (databaseType == DatabaseType.Oracle) ? (ICurrentHierarchyDao)new Oracle.CurrentHierarchyDaoImpl() : new CurrentHierarchyDaoImpl();
        }

        private ICurrentHierarchyDao Impl
        {
            get { return m_impl; }
        }

        /// <summary>
        /// Selects all children of a given parent in the given hierarchy.
        /// </summary>
        /// <param name="connection">The data connection to use.</param>
        /// <param name="parentGuid">Specifies the parent entity whose children to select.</param>
        /// <param name="hierarchyType">Specifies the hierarchy to operate on.</param>
        /// <returns>Collection of Children objects with child Guids.</returns>
        public List<CurrentHierarchyEntry> SelectChildren(IScopedConnection connection, Guid parentGuid, HierarchyType hierarchyType)
        {
            return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.SelectChildren(connection, parentGuid, hierarchyType));
        }

        /// <summary>
        /// Selects the entry for a given object in a hierarchy.
        /// </summary>
        /// <param name="connection">The data connection to use.</param>
        /// <param name="objectGuid">The object whose entry to select.</param>
        /// <param name="hierarchyType">The hierarchy in which to select the entry.</param>
        /// <returns>The retrieved entry (null if not found).</returns>
        public CurrentHierarchyEntry SelectEntry(IScopedConnection connection, Guid objectGuid, HierarchyType hierarchyType)
        {
            return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.SelectEntry(connection, objectGuid, hierarchyType));
        }

        /// <summary>
        /// Selects all root entities in other hierarchy joined (via parent Guid) with children of the given parent in the given hierarchy.
        /// </summary>
        /// <param name="connection">The data connection to use.</param>
        /// <param name="parentGuid">Specifies the parent entity whose children to select.</param>
        /// <param name="ownHierarchyType">Specifies the own hierarchy (referenced to by parentGuid).</param>
        /// <param name="joinedHierarchyType">Specifies the joined hierarchy (whose root entities to select).</param>
        /// <returns>Collection of Children objects with child Guids of roots from the second hierarchy.</returns>
        public List<CurrentHierarchyEntry> SelectRootsInOtherHierarchyJoinedByChildren(IScopedConnection connection, Guid parentGuid, HierarchyType ownHierarchyType, HierarchyType joinedHierarchyType)
        {
            return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.SelectRootsInOtherHierarchyJoinedByChildren(connection, parentGuid, ownHierarchyType, joinedHierarchyType));
        }

        /// <summary>
        /// Records a mapping to the current hierarchy, pointing to the origin event of the hierarchy element additions and updates.
        /// </summary>
        /// <param name="connection">The data connection to use.</param>
        /// <param name="objectGuid">The object guid.</param>
        /// <param name="hierarchyType">The hierarchy to update.</param>
        /// <param name="parentGuid">The parent guid to assign to the object.</param>
        /// <param name="distRecordId">Record id of the origin record.</param>
        /// <returns>Cycle information if a cycle was detected.</returns>
        public HierarchyUpdateResult RecordInCurrentHierarchy(IScopedConnection connection, Guid objectGuid, HierarchyType hierarchyType, Guid parentGuid, ulong distRecordId)
        {
            return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.RecordInCurrentHierarchy(connection, objectGuid, hierarchyType, parentGuid, distRecordId));
        }

        /// <summary>
        /// Deletes hierarchy entries related to the entity with the given guid.
        /// </summary>
        /// <param name="connection">The data connection to use.</param>
        /// <param name="objectGuid">The guid of the affected entity.</param>
        public void RemoveFromCurrentHierarchy(IScopedConnection connection, Guid objectGuid)
        {
            this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.RemoveFromCurrentHierarchy(connection, objectGuid));
        }

        /// <summary>
        /// Deletes specific hierarchy entries.
        /// </summary>
        /// <param name="connection">The data connection to use.</param>
        /// <param name="objectGuid">The guid of the affected entity.</param>
        /// <param name="hierarchyType">Hierarchy to remove from.</param>
        public void RemoveEntryFromCurrentHierarchy(IScopedConnection connection, Guid objectGuid, HierarchyType hierarchyType)
        {
            this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.RemoveEntryFromCurrentHierarchy(connection, objectGuid, hierarchyType));
        }
    }

    /// <summary>
    /// Represents a single child record.
    /// </summary>
    class CurrentHierarchyEntry
    {
        /// <summary>
        /// Constructs the child record.
        /// </summary>
        /// <param name="type">The hierarchy to which this parent-child pair belongs.</param>
        /// <param name="parentGuid">Guid of the parent entry in the hierarchy.</param>
        /// <param name="childGuid">Guid of the child entry in the hierarchy.</param>
        /// <param name="childDistrRecId">DistrRecId of the child entry (the event which caused the child entry in the hierarchy)</param>
        public CurrentHierarchyEntry(HierarchyType type, Guid parentGuid, Guid childGuid, ulong childDistrRecId)
        {
            ChildDistrRecId = childDistrRecId;
            ChildGuid = childGuid;
            ParentGuid = parentGuid;
            Type = type;
        }

        public HierarchyType Type { get; private set; }
        public Guid ParentGuid { get; private set; }
        public Guid ChildGuid { get; private set; }
        public ulong ChildDistrRecId { get; private set; }
    }
}
