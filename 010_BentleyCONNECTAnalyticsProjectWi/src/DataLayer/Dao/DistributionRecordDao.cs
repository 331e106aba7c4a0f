/*
 * Gives access to distribution records on either an Oracle or a SQL Server database behind one
 * interface. The constructor picks the database-specific implementation once, and each public
 * method forwards its arguments unchanged to that implementation. Each call goes through
 * InvokeLoggingErrors together with the caller's reflected method info and the connection.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao {

    using System;
    using System.Collections.Generic;
    using System.Reflection;

    using Connection;
    using Dto;
    using UploadClient;

    internal class DistributionRecordDao : IDistributionRecordDao {
        public DistributionRecordDao(DatabaseType databaseType)
        {
            // Only DatabaseType.Oracle selects the Oracle implementation; every other DatabaseType
            // value falls through to the SQL Server one. The cast to the interface lets the two
            // branches of the conditional share a type.
            m_impl = (databaseType == DatabaseType.Oracle
                ? (IDistributionRecordDao) new Oracle.DistributionRecordDaoImpl()
                : new SqlServer.DistributionRecordDaoImpl());
        }

        /// <summary>
        /// Fixed at construction, so one instance always talks to a single database dialect.
        /// </summary>
        private readonly IDistributionRecordDao m_impl;
        public IDistributionRecordDao Impl { get { return m_impl; } }

        /// <summary>
        /// MethodBase.GetCurrentMethod() is evaluated here, in the wrapper, so InvokeLoggingErrors
        /// receives this method's reflection info rather than the lambda's. The lambda's result,
        /// which may be null, is returned as is.
        /// </summary>
        public ulong? InsertRecord(IScopedConnection connection, ulong typeid, Guid objGuid, ulong revisionId, ulong ordinalNo, string json)
        { return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.InsertRecord(connection, typeid, objGuid, revisionId, ordinalNo, json)); }

        public DistributionRecordDaoEntry LoadEntryById(IScopedConnection connection, ulong id)
        { return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.LoadEntryById(connection, id)); }

        public DistributionRecordDaoEntry FindLastEntryByGuid(IScopedConnection connection, Guid guid, ulong? endOrdinalNo = null)
        { return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.FindLastEntryByGuid(connection, guid, endOrdinalNo)); }

        public List<DistributionRecordDaoEntry> FindNonCurrentEntriesByGuid(IScopedConnection connection, Guid guid, uint maxCount)
        { return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.FindNonCurrentEntriesByGuid(connection, guid, maxCount)); }

        /// <summary>
        /// Uses the same wrapper as the value-returning methods, but with a lambda that returns
        /// nothing.
        /// </summary>
        public void PurgeEntryNotReferencedByEvents(IScopedConnection connection, ulong recordId)
        { this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.PurgeEntryNotReferencedByEvents(connection, recordId)); }

        public DistributionRecordDaoEntry FindOldestEntry(IScopedConnection connection)
        { return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.FindOldestEntry(connection)); }
    }
}
