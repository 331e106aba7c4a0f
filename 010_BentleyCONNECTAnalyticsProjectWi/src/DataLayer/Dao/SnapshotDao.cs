/*
 * Forwards row-snapshot creation to an Oracle or SQL Server implementation chosen once at
 * construction, wrapping each call in InvokeLoggingErrors with the connection and the reflected
 * current method.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
	/// <summary>
	/// Data access object for interface to database
	/// </summary>
	internal class SnapshotDao : ISnapshotDao
	{
		private readonly ISnapshotDao m_impl;

		/// <summary>
		/// Every DatabaseType except Oracle selects the SQL Server implementation.
		/// </summary>
		public SnapshotDao(DatabaseType databaseType)
		{
			switch (databaseType)
			{
				case DatabaseType.Oracle:
					m_impl = new Oracle.SnapshotDaoImpl();
					break;
				default:
					m_impl = new SqlServer.SnapshotDaoImpl();
					break;
			}
		}

		public ISnapshotDao Impl
		{
			get { return m_impl; }
		}

		/// <summary>
		/// All arguments, including maxRows and the ids list, pass through unchanged, and the
		/// returned list comes straight from the wrapper.
		/// </summary>
		public IList<ObjectInventoryItem> CreateRowSnapshots(IScopedConnection connection, HookedTable table, string objectType, uint maxRows, Guid uniqueContext, IList<object> ids)
		{
			return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.CreateRowSnapshots(connection, table, objectType, maxRows, uniqueContext, ids));
		}
	}
}
