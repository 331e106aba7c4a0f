/*
 * Adapts a single HookedTableEntry into a RevTableDeployScriptSourceAbc for a given database type,
 * so the base class's script handling covers exactly that one table.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using System.Collections.Generic;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts
{
    internal class ScriptsForSingleDynamicTable : RevTableDeployScriptSourceAbc
    {
        public HookedTableEntry TableEntry { get; set; }

        public ScriptsForSingleDynamicTable(DatabaseType databaseType, HookedTableEntry tableEntry)
            : base(databaseType)
        {
            TableEntry = tableEntry;
        }

        public override IList<HookedTableEntry> GetTables(IScopedConnection connection, bool forBaseTableValidation = false)
        {
            // Ignores both arguments and returns a one-element list holding the current
            // TableEntry, read at call time. A value assigned through the setter after
            // construction is therefore used, and a null entry gives a list holding null.
            return new List<HookedTableEntry> { TableEntry };
        }
    }
}
