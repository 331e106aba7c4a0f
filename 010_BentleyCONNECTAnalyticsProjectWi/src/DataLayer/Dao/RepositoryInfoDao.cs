using System;
using System.Reflection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.Oracle;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.SqlServer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    internal class RepositoryInfoDao : IRepositoryInfoDao
    {
        private readonly IRepositoryInfoDao m_impl;

        public RepositoryInfoDao(DatabaseType databaseType)
        {
            m_impl = databaseType == DatabaseType.Oracle ? (IRepositoryInfoDao)new Oracle.RepositoryInfoDaoImpl() : new SqlServer.RepositoryInfoDaoImpl();
        }

        private IRepositoryInfoDao Impl
        {
            get { return m_impl; }
        }

        /// <summary>
        /// Returns repository info for the repository identified by the provided connection.
        /// </summary>
        /// <param name="connection">the database connection to use</param>
        /// <returns>repository info corresponding to the repository</returns>
        public RepositoryInfo GetRepositoryInfo( IScopedConnection connection )
        {
            return ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodInfo.GetCurrentMethod(), () => Impl.GetRepositoryInfo( connection ));
        }

        /// <summary>
        /// Ensures that the database contains an entry for the specified source repository.
        /// </summary>
        /// <param name="connection">the database connection to use</param>
        /// <param name="sourceId">the source guid</param>
        /// <param name="name">the name of the source repository. May be null.</param>
        public void EnsureSourceRepositoryEntry(IScopedConnection connection, Guid sourceId, String name)
        {
            ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodInfo.GetCurrentMethod(), () => Impl.EnsureSourceRepositoryEntry(connection, sourceId, name));
        }

        /// <summary>
        /// Returns the last uploader
        /// </summary>
        /// <param name="connection">database connection to use</param>
        /// <returns>the last user</returns>
        public String GetLastUploader(IScopedConnection connection)
        {
            return ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodInfo.GetCurrentMethod(), () => Impl.GetLastUploader(connection));
        }

        /// <summary>
        /// Sets the last uploader
        /// </summary>
        /// <param name="connection">database connection to use</param>
        /// <param name="uploader">the uploader to set</param>
        public void SetLastUploader(IScopedConnection connection, String uploader)
        {
            ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodInfo.GetCurrentMethod(), () => Impl.SetLastUploader(connection, uploader));
        }
    }
}
