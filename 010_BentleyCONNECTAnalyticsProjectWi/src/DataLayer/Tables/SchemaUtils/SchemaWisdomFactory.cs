/*
 * Maps a database type to a shared schema-knowledge object for SQL Server or Oracle.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils
{
    static class SchemaWisdomFactory
    {
        /// <summary>
        /// Both instances are created once with the type, so every call returns the same shared
        /// object.
        /// </summary>
        private static readonly ISchemaWisdom s_sqlServerWisdom = new SchemaWisdomForSqlServer();
        private static readonly ISchemaWisdom s_oracleWisdom = new SchemaWisdomForOracle();
        
        public static ISchemaWisdom GetWisdom(DatabaseType type)
        {
            if (type == DatabaseType.SqlServer) return s_sqlServerWisdom;
            if (type == DatabaseType.Oracle) return s_oracleWisdom;

            // Any other DatabaseType value throws NotImplementedException.
            throw new System.NotImplementedException();
        }
    }
}
