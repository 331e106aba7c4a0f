using System;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables
{
    /// <summary>
    /// Tool class for creating/deleting DMS-specific RE/V/TF/PW tables.
    /// </summary>
    public class DbSchemaDeployerDms
    {
        /// <summary>
        /// Database object uses, specifying what should be used as main REV database
        /// and database engine (Oracle or SQL Server)
        /// </summary>
        public DatabaseType DatabaseType { get; private set; }

        /// <summary>
        /// Optional feature identifefiers.
        /// </summary>
        public DmsOptionalFeatures OptionalFeatures { get; private set; }


        /// <summary>
        /// Production constructor. Creates the instance with the default DMS scripts.
        /// </summary>
        /// <param name="databaseType">The scripted DBMS.</param>
        /// <param name="optionalFeatures">Optional features to include.</param>
        public DbSchemaDeployerDms(DatabaseType databaseType, DmsOptionalFeatures optionalFeatures)
        {
            DatabaseType = databaseType;
            OptionalFeatures = optionalFeatures;
        }

        #region Private helpers

        private IDeployScriptSource[] GetScripts()
        {
            return new IDeployScriptSource[]
                {
                    ScriptsForCommonRevTabs.Get(DatabaseType, true),
                    new ScriptsForHookedDmsTabs(DatabaseType, OptionalFeatures),
                    new ScriptsForHookedDmsEnvTabs(DatabaseType),
                    new ScriptsForHookedDmsProjectTabs(DatabaseType)
                };
        }

        #endregion

        #region Public API

        /// <summary>
        /// Creates all the DMS tables for the specified database.
        /// </summary>
        /// <param name="connectionString">Connection string.</param>
        public void CreateRevTables(string connectionString)
        {
            using (var sc = new ConnectionScope(DatabaseType, connectionString))
            {
                DbSchemaDeployer.CreateRevTables(sc.Connection, GetScripts());
            }
        }

        /// <summary>
        /// Verifies whether the DMS tables exist for the specified database.
        /// </summary>
        /// <param name="connectionString">Connection string.</param>
        /// <param name="baseExists">[out] True if base RE/V tables exist.</param>
        /// <param name="someSuccess">[out] True if that some DMS tables exist.</param>
        /// <returns>True if the database exists and is accessible.</returns>
        public bool VerifyTables(string connectionString, out bool baseExists, out bool someSuccess)
        {
            someSuccess = false;
            baseExists = false;

            using (var sc = new ConnectionScope(DatabaseType, connectionString))
            {
                bool someSuccessBase;
                var baseOk = DbSchemaDeployer.VerifyBaseTables(this.DatabaseType, sc.Connection, GetScripts(),
                                                               out someSuccessBase);
                if (!baseOk)
                    return false;
            }

            baseExists = true;

            using (var sc = new ConnectionScope(DatabaseType, connectionString))
            {
                var ok = DbSchemaDeployer.VerifyRevTables(
                        this.DatabaseType, sc.Connection, GetScripts(), out someSuccess);
                return ok;
            }
        }

        /// <summary>
        /// Drops all the DMS tables from the specified database.
        /// </summary>
        /// <param name="connectionString">Connection string.</param>
        /// <param name="honorStaysAfterUndeploy">True if "after undeploy" features which should survive
        /// complete undeployment are honored, false otherwise.</param>
        public void DropRevTables(string connectionString, bool honorStaysAfterUndeploy = true)
        {
            using (var sc = new ConnectionScope(DatabaseType, connectionString))
            {
                var scripts = new IDeployScriptSource[]
                    {
                        new ScriptsForHookedDmsTabs(DatabaseType, DmsOptionalFeatures.All),
                        new ScriptsForHookedDmsEnvTabs(DatabaseType),
                        new ScriptsForHookedDmsProjectTabs(DatabaseType),
                        ScriptsForCommonRevTabs.Get(DatabaseType, honorStaysAfterUndeploy)
                    };

                DbSchemaDeployer.DropRevTables(sc.Connection, scripts);
            }
        }

        #endregion

        #region Database Utitily

        /// <summary>
        /// Verifies whether the Oracle client library is accessible for ODP.NET.
        /// </summary>
        public static bool CheckOracleClient()
        {
            try
            {
                OracleConnectionFactory.MakeConnection("Data Source=test");
            }
            catch (Exception)
            {
                return false;
            }

            return true;
        }

        #endregion
    }
}
