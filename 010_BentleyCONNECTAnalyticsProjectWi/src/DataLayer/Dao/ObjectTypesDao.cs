/*
 * Forwards object type record calls, for one type name or a whole HookedTableCollection, to an
 * Oracle or SQL Server implementation chosen from the DatabaseType. Each call is wrapped in
 * InvokeLoggingErrors with the connection and the current MethodInfo.
 */
using System.Collections.Generic;
using System.Reflection;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    class ObjectTypesDao : IObjectTypesDao
    {
        readonly IObjectTypesDao m_impl;

        public ObjectTypesDao( DatabaseType databaseType )
        {
            // Any DatabaseType other than Oracle gets the SqlServer implementation.
            m_impl = databaseType == DatabaseType.Oracle
                ? (IObjectTypesDao) new Oracle.ObjectTypesDaoImpl()
                : new SqlServer.ObjectTypesDaoImpl();
        }

        /// <summary>
        /// Exposed publicly; calls made through it bypass the InvokeLoggingErrors wrapping used by
        /// the methods below.
        /// </summary>
        public IObjectTypesDao Impl { get { return m_impl; } }

        #region IObjectTypesDao Members

        /// <inheritdoc />
        public ulong EnsureObjectTypeRecord( IScopedConnection connection, string objectTypeName )
        {
            return this.InvokeLoggingErrors( connection, MethodInfo.GetCurrentMethod(), () => Impl.EnsureObjectTypeRecord(connection, objectTypeName));
        }

        /// <inheritdoc />
        public IDictionary<string, ulong> EnsureObjectTypeRecords( IScopedConnection connection, HookedTableCollection tableCollection )
        {
            return this.InvokeLoggingErrors( connection, MethodInfo.GetCurrentMethod(), () => Impl.EnsureObjectTypeRecords(connection, tableCollection) );
        }
        #endregion
    }
}
