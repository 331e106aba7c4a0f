/*
 * Routes garbage collector queue operations to an Oracle or SQL Server implementation, picked once
 * from the DatabaseType. Each call is wrapped in InvokeLoggingErrors together with the connection
 * and the calling method's MethodInfo. Callers enqueue tasks, pull the top entry, and delete an
 * entry by its queue entry id.
 */
using System;
using System.Reflection;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    class GarbageCollectorQueueDao : IGarbageCollectorQueueDao
    {
        readonly IGarbageCollectorQueueDao m_impl;

        public GarbageCollectorQueueDao( DatabaseType databaseType )
        {
            // Any value other than DatabaseType.Oracle, not only SQL Server, selects the SqlServer
            // implementation.
            m_impl = databaseType == DatabaseType.Oracle
                ? (IGarbageCollectorQueueDao)new Oracle.GarbageCollectorQueueDaoImpl()
                : new SqlServer.GarbageCollectorQueueDaoImpl();
        }

        IGarbageCollectorQueueDao Impl { get { return m_impl; } }

        public ulong GetEntryCount( IScopedConnection connection )
        {
            // MethodInfo.GetCurrentMethod() is evaluated in this wrapper, so the method handed on
            // is the public wrapper method rather than the implementation's.
            return this.InvokeLoggingErrors( connection, MethodInfo.GetCurrentMethod(), () => Impl.GetEntryCount(connection) );
        }

        public ulong EnqueueTask( IScopedConnection connection, Guid objGuid, ulong distRecordId )
        {
            return this.InvokeLoggingErrors( connection, MethodInfo.GetCurrentMethod(), () => Impl.EnqueueTask( connection, objGuid, distRecordId ));
        }

        public GarbageCollectorQueueDaoEntry PullTopEntry( IScopedConnection connection )
        {
            return this.InvokeLoggingErrors( connection, MethodInfo.GetCurrentMethod(), () => Impl.PullTopEntry( connection ));
        }

        public void DeleteEntry( IScopedConnection connection, ulong queueEntryId )
        {
            this.InvokeLoggingErrors( connection, MethodInfo.GetCurrentMethod(), () => Impl.DeleteEntry(connection, queueEntryId) );
        }
    }
}
