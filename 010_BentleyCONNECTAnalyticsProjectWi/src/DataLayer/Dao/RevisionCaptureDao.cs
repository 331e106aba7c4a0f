using System;
using System.Collections.Generic;
using System.Reflection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    internal class RevisionCaptureDao : IRevisionCaptureDao
    {
        public const String SchemaVersion = "8.11.11";

        private readonly IRevisionCaptureDao m_impl;

        public RevisionCaptureDao(DatabaseType databaseType)
        {
            m_impl = databaseType == DatabaseType.Oracle ? (IRevisionCaptureDao)new Oracle.RevisionCaptureDaoImpl(SchemaVersion) : new SqlServer.RevisionCaptureDaoImpl(SchemaVersion);
        }

        public IRevisionCaptureDao Impl
        {
            get { return m_impl; }
        }

        /// <summary>
        /// Returns the captured revisions of the given table and object type.
        /// </summary>
        /// <param name="connection">the database connection to use</param>
        /// <param name="table">the hooked table to read</param>
        /// <param name="objectType">the object type of the revisions</param>
        /// <param name="maxRows">the maximum number of rows to return</param>
        /// <param name="uniqueContext">the context of the selection</param>
        /// <param name="dbTimeZone">the time zone of the database</param>
        /// <returns>the captured revisions</returns>
        public List<RevisionCapture> Select(IScopedConnection connection, HookedTable table, String objectType, uint maxRows, Guid uniqueContext, TimeZoneInfo dbTimeZone)
        {
            return ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodBase.GetCurrentMethod(), () => Impl.Select(connection, table, objectType, maxRows, uniqueContext, dbTimeZone));
        }

        /// <summary>
        /// Deletes a captured revision row.
        /// </summary>
        /// <param name="connection">the database connection to use</param>
        /// <param name="table">the hooked table the row belongs to</param>
        /// <param name="recordRowId">the id of the row to delete</param>
        public void DeleteRow(IScopedConnection connection, HookedTable table, ulong recordRowId)
        {
            ConnectionLoggingExtensions.InvokeLoggingErrors(this, connection, MethodBase.GetCurrentMethod(), () => Impl.DeleteRow(connection, table, recordRowId));
        }
    }
}
