/*
 * Gives access to the push queue on either an Oracle or a SQL Server database. The constructor
 * chooses the implementation once from the database type. Every member then forwards the same
 * arguments to it through InvokeLoggingErrors, passing along the connection and the wrapper's
 * reflected method info.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao {

    using System.Collections.Generic;
    using System.Reflection;
    using Connection;
    using Dto;
    using UploadClient;

    internal class PushQueueDao : IPushQueueDao {
        public PushQueueDao(DatabaseType databaseType)
        {
            // Any DatabaseType other than Oracle gets the SQL Server implementation.
            m_impl = (databaseType == DatabaseType.Oracle ? 
                (IPushQueueDao) new Oracle.PushQueueDaoImpl() : new SqlServer.PushQueueDaoImpl());
        }

        private readonly IPushQueueDao m_impl;
        public IPushQueueDao Impl { get { return m_impl; } }

        public ulong GetEntryCount(IScopedConnection connection)
        { return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.GetEntryCount(connection)); }

        public void Enqueue(IScopedConnection connection, ulong subscriber, ulong eventId)
        { this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.Enqueue(connection, subscriber, eventId)); }

        public List<PushQueueDaoJoinedEntry> PeekJoined(IScopedConnection connection, uint maxCount, ulong subscriber)
        { return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.PeekJoined(connection, maxCount, subscriber)); }

        /// <summary>
        /// A null subscriber is forwarded as null. Callers that omit it get whatever unfiltered
        /// behaviour the implementation defines.
        /// </summary>
        public List<PushQueueDaoJoinedEntry> DequeueJoined(IScopedConnection connection, uint maxCount, ulong? subscriber = null)
        { return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.DequeueJoined(connection, maxCount, subscriber)); }

        /// <summary>
        /// The wrapper returns nothing; it only forwards the delete of the single entry id.
        /// </summary>
        public void Delete(IScopedConnection connection, ulong entryId)
        { this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.Delete(connection, entryId)); }
    }
}
