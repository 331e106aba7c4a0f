using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables
{
    /// <summary>
    /// Tool class for creating/deleting TMS-specific RE/V/TF/PW tables.
    /// </summary>
    public class DbSchemaDeployerTms
    {
        /// <summary>
        /// Database object uses, specifying what should be used as main REV database
        /// and database engine (Oracle or SQL Server)
        /// </summary>
        public DatabaseType DatabaseType { get; private set; }

        /// <summary>
        /// Production constructor. Creates the instance with the default TMS scripts.
        /// </summary>
        public DbSchemaDeployerTms()
        {
            this.DatabaseType = DatabaseType.SqlServer;
        }

        #region Private helpers

        private IDeployScriptSource[] GetScripts(bool honorStaysAfterUndeploy)
        {
            return new IDeployScriptSource[]
                {
                    ScriptsForCommonRevTabs.Get(DatabaseType, honorStaysAfterUndeploy),
                    new ScriptsForHookedTmsTabs(DatabaseType)
                };
        }

        #endregion

        #region Public API

        /// <summary>
        /// Creates all the TMS tables for the specified database.
        /// </summary>
        /// <param name="connectionString">Connection string.</param>
        public void CreateRevTables(string connectionString)
        {
            using (var sc = new ConnectionScope(DatabaseType.SqlServer, connectionString))
            {
                DbSchemaDeployer.CreateRevTables(sc.Connection, GetScripts(true));
            }
        }

        /// <summary>
        /// Drops all the TMS tables/views from the specified database.
        /// </summary>
        /// <param name="connectionString">Connection string.</param>
        /// <param name="honorStaysAfterUndeploy">True if "after undeploy" features which should survive
        /// complete undeployment are honored, false otherwise.</param>
        public void DropRevTables(string connectionString, bool honorStaysAfterUndeploy = true)
        {
            using (var sc = new ConnectionScope(DatabaseType.SqlServer, connectionString))
            {
                DbSchemaDeployer.DropRevTables(sc.Connection, GetScripts(honorStaysAfterUndeploy));
            }
        }

        /// <summary>
        /// Verifies whether the TMS tables exist for the specified database.
        /// </summary>
        /// <param name="connectionString">Connection string.</param>
        /// <param name="baseExists">[out] True if base RE/V tables exist.</param>
        /// <param name="someSuccess">[out] True if that some TMS tables exist.</param>
        /// <returns>True if the database exists and is accessible.</returns>
        public bool VerifyTables(string connectionString, out bool baseExists, out bool someSuccess)
        {
            someSuccess = false;
            baseExists = false;

            using (var sc = new ConnectionScope(DatabaseType.SqlServer, connectionString))
            {
                bool someSuccessBase;
                var baseOk = DbSchemaDeployer.VerifyBaseTables(DatabaseType.SqlServer, sc.Connection,
                                                               GetScripts(true),
                                                               out someSuccessBase);
                if (!baseOk)
                    return false;
            }

            baseExists = true;

            using (var sc = new ConnectionScope(DatabaseType.SqlServer, connectionString))
            {
                var ok = DbSchemaDeployer.VerifyRevTables(
                    DatabaseType.SqlServer, sc.Connection, GetScripts(true), out someSuccess);
                return ok;
            }
        }

        #endregion
    }
}
