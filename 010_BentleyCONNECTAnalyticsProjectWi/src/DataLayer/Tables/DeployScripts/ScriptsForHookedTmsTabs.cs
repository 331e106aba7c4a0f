/*
 * Supplies the list of hooked Tms tables for which revision deploy scripts are built. The list is
 * fixed at construction, either from all Tms hooked tables not marked MissingTable or from a
 * sequence the caller gives. GetTables never queries the connection.
 */
using System.Collections.Generic;
using System.Linq;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts
{
    internal class ScriptsForHookedTmsTabs : RevTableDeployScriptSourceAbc
    {
        private readonly IList<HookedTableEntry> m_getTables;

        public ScriptsForHookedTmsTabs(DatabaseType databaseType)
            : base(databaseType)
        {
            m_getTables = new List<HookedTableEntry>(HookedTableCollection.Tms.All.Where(t0 => !t0.TableInfo.MissingTable));
        }

        public ScriptsForHookedTmsTabs(DatabaseType databaseType, IEnumerable<HookedTableEntry> tables)
            : base(databaseType)
        {
            m_getTables = new List<HookedTableEntry>(tables);
        }

        public override IList<HookedTableEntry> GetTables(IScopedConnection connection, bool forBaseTableValidation = false)
        {
            if (forBaseTableValidation)
            {
                // Base-table validation sees only entries whose TableInfo is flagged
                // IsBaseOriginal. Otherwise the stored list instance itself is returned.
                return m_getTables.Where(t => t.TableInfo.IsBaseOriginal).ToList();
            }
            return m_getTables;
        }
    }
}
