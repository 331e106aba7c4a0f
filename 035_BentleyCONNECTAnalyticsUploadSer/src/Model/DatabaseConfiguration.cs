/*
 * Builds connection strings from server, database and credentials, and hands them to
 * DbSchemaDeployerDms or DbSchemaDeployerTms to check, create or drop schema tables. Results come
 * back as DatabaseSchemaStatus values. Dms calls use the caller's database type, while each Tms
 * call fixes it to SQL Server. The two status checks turn exceptions into Erroneous. Configure and
 * cleanup calls let exceptions propagate, and they run inside a wait cursor that the using block
 * disposes even on failure.
 */
using System;

using System.Reflection;
using System.Windows.Media.Animation;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;

using Bentley.CONNECT.Analytics.UploadClient;

using Bentley.CONNECT.Analytics.UploadServiceConfig.ViewModel;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.Model
{
    // A thin wrapper around DbSchemaDeployerDms and Tms connection methods.
    // Hides unneeded and Oracle-specific implementation details from the GUI layer.
    internal class DatabaseConfiguration : IDatabaseConfiguration
    {
        /// <summary>
        /// For Oracle the database name is ignored: server "ORCL", user "u" and password "p" give
        /// "Data Source=ORCL;User ID=u;Password=p;". Any other type also adds "Initial
        /// Catalog={db};".
        /// </summary>
        private static string GetConnectionString(DatabaseType dbType, string server, string db, string user, string psswd)
        {
            if (dbType == DatabaseType.Oracle)
            {
                var sqlConnectionString = string.Format("Data Source={0};User ID={1};Password={2};",
                    server, user, psswd);
                return sqlConnectionString;
            }

            else
            {
                var sqlConnectionString = string.Format("Data Source={0};Initial Catalog={1};User ID={2};Password={3};",
                    server, db, user, psswd);
                return sqlConnectionString;
            }
        }

        /// <summary>
        /// The deployer is constructed before the try block, so a constructor exception reaches the
        /// caller instead of becoming Erroneous.
        /// </summary>
        public DatabaseSchemaStatus GetDmsSchemaStatus(DatabaseType dbType, string server, string db, string user, string psswd, DmsOptionalFeatures optionalFeatures)
        {
            var dbDeployer = new DbSchemaDeployerDms(dbType, optionalFeatures);
            try
            {
                var sqlConnectionString = GetConnectionString(dbType, server, db, user, psswd);
                bool noTables;
                bool allTables;
                var result = dbDeployer.VerifyTables(sqlConnectionString, out noTables, out allTables);
                // The mapping is: VerifyTables true gives Valid. False with noTables false gives
                // Unrecognized. False with noTables true picks PartlyInstrumented when allTables
                // is set, else Uninstrumented.
                if (result)
                {
                    return DatabaseSchemaStatus.Valid;
                }
                else
                {
                    if (!noTables)
                    {
                        return DatabaseSchemaStatus.Unrecognized;
                    }
                    else
                    {
                        return allTables ? DatabaseSchemaStatus.PartlyInstrumented : DatabaseSchemaStatus.Uninstrumented;
                    }
                }
            }
            catch (Exception e)
            {
                // Only the message is logged before the error is reported as a status.
                this.GetLogger(MethodInfo.GetCurrentMethod()).error(e.Message);
                return DatabaseSchemaStatus.Erroneous;
            }
        }

        /// <summary>
        /// Returns Valid whenever DropRevTables returns normally. Failures surface only as
        /// exceptions.
        /// </summary>
        public DatabaseSchemaStatus CleanupDmsDatabase(DatabaseType dbType, string server, string db, string user, string psswd)
        {
            var sqlConnectionString = GetConnectionString(dbType, server, db, user, psswd);

            using (new ApplicationMainWindowDialogContentViewModel.WaitCursor())
            {
                // Try to make sure all we could go away.
                var dbDeployer = new DbSchemaDeployerDms(dbType, DmsOptionalFeatures.All);
                dbDeployer.DropRevTables(sqlConnectionString, true);
                return DatabaseSchemaStatus.Valid;
            }
        }

        /// <summary>
        /// Same status mapping as the Dms check, but the connection string is always built as SQL
        /// Server, so the Oracle form is never used here.
        /// </summary>
        public DatabaseSchemaStatus GetTmsSchemaStatus(string server, string db, string user, string psswd)
        {
            var dbDeployer = new DbSchemaDeployerTms();
            try
            {
                var sqlConnectionString = GetConnectionString(DatabaseType.SqlServer, server, db, user, psswd);
                bool noTables;
                bool allTables;
                var result = dbDeployer.VerifyTables(sqlConnectionString, out noTables, out allTables);
                if (result)
                {
                    return DatabaseSchemaStatus.Valid;
                }
                else
                {
                    if (!noTables)
                    {
                        return DatabaseSchemaStatus.Unrecognized;
                    }
                    else
                    {
                        return allTables ? DatabaseSchemaStatus.PartlyInstrumented : DatabaseSchemaStatus.Uninstrumented;
                    }
                }
            }
            catch (Exception)
            {
                // Unlike the Dms check, the exception is discarded without being logged.
                return DatabaseSchemaStatus.Erroneous;
            }
        }

        /// <summary>
        /// The deployer and connection string are built before the wait cursor appears, so a
        /// failure there shows no busy cursor. Valid is returned once CreateRevTables returns.
        /// </summary>
        public DatabaseSchemaStatus ConfigureDmsDatabase(DatabaseType dbType, string server, string db, string user, string psswd, DmsOptionalFeatures optionalFeatures)
        {
            var dbDeployer = new DbSchemaDeployerDms(dbType, optionalFeatures);
            var sqlConnectionString = GetConnectionString(dbType, server, db, user, psswd);

            using (new ApplicationMainWindowDialogContentViewModel.WaitCursor())
            {
                dbDeployer.CreateRevTables(sqlConnectionString);
                return DatabaseSchemaStatus.Valid;
            }
        }

        public DatabaseSchemaStatus ConfigureTmsDatabase(string server, string db, string user, string psswd)
        {

            var dbDeployer = new DbSchemaDeployerTms();
            var sqlConnectionString = GetConnectionString(DatabaseType.SqlServer, server, db, user, psswd);
            using (new ApplicationMainWindowDialogContentViewModel.WaitCursor())
            {
                dbDeployer.CreateRevTables(sqlConnectionString);
                return DatabaseSchemaStatus.Valid;
            }
        }

       

        /// <summary>
        /// Mirrors CleanupDmsDatabase for the Tms schema with a SQL Server connection string. It
        /// returns Valid unless DropRevTables throws.
        /// </summary>
        public DatabaseSchemaStatus CleanupTmsDatabase(string server, string db, string user, string psswd)
        {
            var dbDeployer = new DbSchemaDeployerTms();
            var sqlConnectionString = GetConnectionString(DatabaseType.SqlServer, server, db, user, psswd);
            using (new ApplicationMainWindowDialogContentViewModel.WaitCursor())
            {
                dbDeployer.DropRevTables(sqlConnectionString, true);
                return DatabaseSchemaStatus.Valid;
            }
        }

        /// <summary>
        /// Delegates to the static check on the Dms deployer; no connection string is involved.
        /// </summary>
        public bool CheckOracleClient()
        {
            return DbSchemaDeployerDms.CheckOracleClient();
        }


    }
}
