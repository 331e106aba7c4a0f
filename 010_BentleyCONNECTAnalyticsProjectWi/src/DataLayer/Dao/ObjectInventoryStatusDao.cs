/*
 * Gives object inventory status access by forwarding each call to an Oracle or SQL Server
 * implementation chosen once from the DatabaseType. Each call passes through InvokeLoggingErrors
 * with the connection and the current method's MethodInfo. The methods read per-type status and
 * overall progress, start and record inventory progress per type id, and record maximum union
 * ordinals. No state is kept here beyond the chosen implementation.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    class ObjectInventoryStatusDao : IObjectInventoryStatusDao
    {
        readonly IObjectInventoryStatusDao m_impl;

        public ObjectInventoryStatusDao( DatabaseType databaseType )
        {
            // Only DatabaseType.Oracle picks the Oracle implementation; every other value falls to
            // SqlServer.
            m_impl = databaseType == DatabaseType.Oracle
                ? (IObjectInventoryStatusDao)new Oracle.ObjectInventoryStatusDaoImpl()
                : new SqlServer.ObjectInventoryStatusDaoImpl();
        }

        /// <summary>
        /// This property is public, so callers using it reach the implementation directly and skip
        /// the InvokeLoggingErrors wrapping.
        /// </summary>
        public IObjectInventoryStatusDao Impl { get { return m_impl; } }

        public ObjectInventoryStatusDaoEntry GetObjectStatus( IScopedConnection connection, ulong typeId )
        {
            return this.InvokeLoggingErrors( connection, MethodInfo.GetCurrentMethod(), () => Impl.GetObjectStatus(connection, typeId) );
        }

        public Dictionary<ulong, bool> GetIsCompletedForKnownObjects( IScopedConnection connection )
        {
            return this.InvokeLoggingErrors( connection, MethodInfo.GetCurrentMethod(), () => Impl.GetIsCompletedForKnownObjects(connection) );
        }

        /// <summary>
        /// The tuple is returned exactly as the implementation produces it; this wrapper gives its
        /// two parts no meaning.
        /// </summary>
        public Tuple<ulong, ulong> GetProgress( IScopedConnection connection )
        {
            return this.InvokeLoggingErrors( connection, MethodInfo.GetCurrentMethod(), () => Impl.GetProgress(connection) );
        }

        public bool InitInventoryProgress( IScopedConnection connection, ulong typeId, HookedTable table )
        {
            return this.InvokeLoggingErrors( connection, MethodInfo.GetCurrentMethod(), () => Impl.InitInventoryProgress(connection, typeId, table) );
        }

        /// <summary>
        /// objectIds and prevLastIds are passed on as the same array references and are not copied.
        /// </summary>
        public bool RecordInventoryProgress( IScopedConnection connection, ulong typeId, ObjectIdVal[] objectIds, ObjectIdVal[] prevLastIds, ulong countProcessed )
        {
            return this.InvokeLoggingErrors( connection, MethodInfo.GetCurrentMethod(), () => Impl.RecordInventoryProgress(connection, typeId, objectIds, prevLastIds, countProcessed) );
        }

        public void RecordInventoryComplete( IScopedConnection connection, ulong typeId, ulong countProcessed )
        {
            this.InvokeLoggingErrors( connection, MethodInfo.GetCurrentMethod(), () => Impl.RecordInventoryComplete(connection, typeId, countProcessed) );
        }

        public void RecordMaxUnionOrdinal( IScopedConnection connection, ulong typeId, ulong maxOrdinalNo )
        {
            this.InvokeLoggingErrors( connection, MethodInfo.GetCurrentMethod(), () => Impl.RecordMaxUnionOrdinal(connection, typeId, maxOrdinalNo) );
        }


        /// <summary>
        /// The returned set comes straight from the implementation; this wrapper neither copies nor
        /// filters it.
        /// </summary>
        public HashSet<ulong> RecordMaxUnionOrdinalsForEmptyTables( IScopedConnection connection, IDictionary<string, ulong> objectTypeMap, IEnumerable<HookedTableEntry> tables, ulong maxOrdinalNo )
        {
            return this.InvokeLoggingErrors( connection, MethodInfo.GetCurrentMethod(), () => Impl.RecordMaxUnionOrdinalsForEmptyTables(connection, objectTypeMap, tables, maxOrdinalNo) );
        }

        public bool GetCompleteUnionOrdinal( IScopedConnection connection, IDictionary<string, ulong> objectTypeMap, IEnumerable<HookedTableEntry> tables, out ulong maxSafeOrdinalNo )
        {
            // A lambda cannot capture an out parameter, so the implementation writes to this
            // local, which is then copied into maxSafeOrdinalNo; it stays 0 unless the
            // implementation call assigns it.
            var safeOrdinal = (ulong) 0;
            var result = this.InvokeLoggingErrors( connection, MethodInfo.GetCurrentMethod(), () => Impl.GetCompleteUnionOrdinal(connection, objectTypeMap, tables, out safeOrdinal) );
            maxSafeOrdinalNo = safeOrdinal;
            return result;
        }
    }
}
