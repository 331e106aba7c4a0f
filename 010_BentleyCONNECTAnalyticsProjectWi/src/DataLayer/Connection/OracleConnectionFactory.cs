/*
 * Builds an Oracle managed-driver connection from a connection string, unopened, and returns it as
 * the provider-neutral DbConnection type.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection
{
    using Oracle.ManagedDataAccess.Client;
    using System.Data.Common;

    internal class OracleConnectionFactory
    {
        public static DbConnection MakeConnection(string connectionString)
        {
            return new OracleConnection(connectionString) as DbConnection;
        }
    }
}
