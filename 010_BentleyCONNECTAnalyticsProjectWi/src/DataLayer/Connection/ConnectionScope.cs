namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection
{
    using System;

    /// <summary>
    /// A connection scope is a scope of a database connection that takes care of controlling right commits and rollbacks
    /// on abort on exception. The connection is exposed as <see cref="IScopedConnection"/> object. The scope itself is 
    /// scoped oject <see cref="IDisposable"/>.
    /// </summary>
    /// <see cref="IScopedConnection"/>
    public class ConnectionScope : IConnectionScope
    {
        private System.Data.Common.DbConnection m_dbConnection;

        /// <summary>
        /// Initializes a new instance of the <see cref="ConnectionScope"/> class.
        /// </summary>
        /// <param name="databaseType">Target database type.</param>
        /// <param name="connectionString">The connection string to use to get the connection.</param>
        public ConnectionScope(Dto.DatabaseType databaseType, string connectionString)
        {
            this.m_dbConnection = databaseType == Dto.DatabaseType.SqlServer
                ? new System.Data.SqlClient.SqlConnection(connectionString) as System.Data.Common.DbConnection
                : OracleConnectionFactory.MakeConnection(connectionString);
            this.m_dbConnection.Open();
            this.Connection = new ScopedConnection(databaseType, this.m_dbConnection, null);
        }

        /// <summary>
        /// Gets the connection object in this scope.
        /// </summary>
        /// <value>The connection.</value>
        public IScopedConnection Connection { get; private set; }

        /// <summary>
        /// Cleans up the scoped connection when the scope object is disposed.
        /// </summary>
        public void Dispose()
        {
            // Clean up resources.
            using (this.m_dbConnection)
            {
                this.m_dbConnection = null;
            }
        }
    }
}
