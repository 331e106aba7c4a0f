/*
 * Declares a schema status enum and a contract to inspect, configure and clean up two databases,
 * DMS and TMS, each call taking connection details and returning a status.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;

namespace Bentley.CONNECT.Analytics.UploadServiceConfig.Model
{
    public enum DatabaseSchemaStatus
    {
        /// <summary>
        /// Zero is the enum default, so an unset status reads as Unknown.
        /// </summary>
        Unknown = 0,
        NotRelevant = 100,
        /// <summary>
        /// These four failure states use negative values, so any status below zero is one of them.
        /// </summary>
        Erroneous = -1,
        Uninstrumented = -2,
        PartlyInstrumented = -3,
        Unrecognized = -4,
        Valid = 1
    }

    public interface IDatabaseConfiguration
    {
        DatabaseSchemaStatus GetDmsSchemaStatus(DatabaseType dbType, string server, string db, string user, string psswd, DmsOptionalFeatures optionalFeatures);
        DatabaseSchemaStatus ConfigureDmsDatabase(DatabaseType dbType, string server, string db, string user, string psswd, DmsOptionalFeatures optionalFeatures);
        /// <summary>
        /// Cleanup takes no optional features, unlike the status and configure calls.
        /// </summary>
        DatabaseSchemaStatus CleanupDmsDatabase(DatabaseType dbType, string server, string db, string user, string psswd);

        DatabaseSchemaStatus GetTmsSchemaStatus(string server, string db, string user, string psswd);
        DatabaseSchemaStatus ConfigureTmsDatabase(string server, string db, string user, string psswd);
        DatabaseSchemaStatus CleanupTmsDatabase(string server, string db, string user, string psswd);

        bool CheckOracleClient();
    }
}
