using System.Collections.Generic;
using System.Linq;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts
{
    /// <summary>
    /// Some common tables need very little in the terms of extra generated code; this class abstracts out
    /// this logic.
    /// </summary>
    internal abstract class ScriptsForCommonRevTabs : IDeployScriptSource
    {
        protected ScriptsForCommonRevTabs(bool honorStaysAfterUndeploy)
        {
            HonorStaysAfterUndeploy = honorStaysAfterUndeploy;
        }

        protected abstract DbObject[] DbObjectList { get; }

        public bool HonorStaysAfterUndeploy { get; private set; }

        public static IDeployScriptSource Get(DatabaseType databaseType, bool honorStaysAfterUndeploy)
        {
            if (databaseType == DatabaseType.SqlServer)
            {
                return new ScriptsForCommonRevTabsSqlServer(honorStaysAfterUndeploy);
            }
            if (databaseType == DatabaseType.Oracle)
            {
                return new ScriptsForCommonRevTabsOracle(honorStaysAfterUndeploy);
            }
            throw new System.NotSupportedException();
        }

        /// <summary>
        /// Table creation scripts; entire creation of all rev tables; dependent on version of the database.
        /// </summary>
        public IList<ConditionalDeployScripts> GetDeployScripts(IScopedConnection connection)
        {
            var retVal = DbObjectList
                .Select(t => t.GetConditionalCreateScripts())
                .Where(s => s != null)
                .ToList()
                ;

            return retVal;
        }

        /// <summary>
        /// Table destruction scripts
        /// </summary>
        public IList<ConditionalDeployScripts> GetUndeployScripts(IScopedConnection connection)
        {
            var retVal = DbObjectList
                .Where(o => !HonorStaysAfterUndeploy || !o.DeployFlags.HasFlag(DbObjectDeployFlags.StaysAfterUndeploy))
                .Reverse()
                .Select(t => t.GetConditionalDropScripts())
                .Where(s => s != null)
                .ToList();

            return retVal;
        }

        /// <summary>
        /// Verification queries to check for presence of all deployed tables
        /// </summary>
        public IList<string> GetDeployedTableVerificationScripts(IScopedConnection connection, string parameterName)
        {
            var retVal = DbObjectList
                .Select(t => t.GetCheckExistsScript(parameterName))
                .Where(s => !string.IsNullOrEmpty(s))
                .ToList();

            return retVal;
        }

        /// <summary>
        /// Verification queries to check for presence of all base tables
        /// </summary>
        public IList<string> GetBaseTableVerificationScripts(IScopedConnection connection, string parameterName)
        {
            return new List<string>();
        }
    }
}
