using System.Collections.Generic;
using System.Linq;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts
{
    /// <summary>
    /// Provides deploy scripts for our DMS ENV tables
    /// </summary>
    internal class ScriptsForHookedDmsEnvTabs : RevTableDeployScriptSourceAbc
    {
        /// <summary>
        /// Construct the object
        /// </summary>
        /// <param name="databaseType">database type</param>
        public ScriptsForHookedDmsEnvTabs(DatabaseType databaseType)
            : base(databaseType)
        {
        }

        /// <summary>
        /// Get our DMS ENV tables
        /// </summary>
        /// <param name="connection">db connection</param>
        /// <param name="forBaseTableValidation"></param>
        /// <returns>our tables</returns>
        public override IList<HookedTableEntry> GetTables(Connection.IScopedConnection connection, bool forBaseTableValidation = false)
        {
            if (forBaseTableValidation)
            {
                return new List<HookedTableEntry>();
            }
            else
            {
                return HookedTableCollection.DmsEnv(new DefaultDmsDataLayer(this.DatabaseType), connection).All.ToList();
            }
        }
    }
}
