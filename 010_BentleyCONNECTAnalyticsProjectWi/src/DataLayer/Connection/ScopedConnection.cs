/*
 * Pairs a database type and a DbConnection with an optional transaction. BeginTransaction starts a
 * transaction on the same underlying connection. It returns that transaction wrapped in a
 * ScopedTransaction that holds a new ScopedConnection. The original instance's Transaction stays
 * unchanged, so only the new connection enlists commands.
 */
using System.Data.Common;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection
{
    public class ScopedConnection : IScopedConnection
    {
        public ScopedConnection(DatabaseType databaseType, DbConnection sqlConnection, DbTransaction transaction = null)
        {
            DatabaseType = databaseType;
            DbConnection = sqlConnection;
            Transaction = transaction;
        }

        public DatabaseType DatabaseType { get; private set; }

        public DbConnection DbConnection { get; private set; }

        public DbTransaction Transaction { get; private set; }

        public IScopedTransaction BeginTransaction()
        {
            var tran = DbConnection.BeginTransaction();
            var sconn = new ScopedConnection(DatabaseType, DbConnection, tran);
            return new ScopedTransaction(sconn);
        }
    }
}
