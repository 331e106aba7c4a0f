using System;
using System.Reflection;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    /// <summary>
    /// Project Space Record History Dao
    /// </summary>
    internal class ProjectSpaceRecordDao : IProjectSpaceRecordDao
    {
        private readonly IProjectSpaceRecordDao m_impl;

        /// <summary>
        /// Constructor, sets up a DAO based on the database type
        /// </summary>
        /// <param name="databaseType">Database type</param>
        public ProjectSpaceRecordDao(DatabaseType databaseType)
        {
            m_impl = databaseType == DatabaseType.Oracle
                         ? (IProjectSpaceRecordDao)new Oracle.ProjectSpaceRecordDaoImpl()
                         : new SqlServer.ProjectSpaceRecordDaoImpl();
        }

        private IProjectSpaceRecordDao Impl { get { return m_impl; } }

        #region IProjectSpaceRecordDao Members

        /// <summary>
        /// Ensures the space record exists in the history, by either retrieving the record for it or creating new one.
        /// </summary>
        /// <param name="connection">Enclosing connection.</param>
        /// <param name="spaceId">Space ID.</param>
        /// <returns>A project space record.</returns>
        [ConnectionLogScope]
        public ProjectSpaceRecordEntry EnsureProjectSpaceRecord(IScopedConnection connection, Guid spaceId)
        {
            return ConnectionLoggingExtensions.InvokeLoggingErrors<ProjectSpaceRecordEntry, ProjectSpaceRecordDao>(this, connection, MethodBase.GetCurrentMethod(), () => Impl.EnsureProjectSpaceRecord(connection, spaceId));
        }
        #endregion
    }
}
