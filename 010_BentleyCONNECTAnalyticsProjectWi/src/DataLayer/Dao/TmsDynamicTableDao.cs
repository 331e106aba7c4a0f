/*
 * Dynamic table DAO that reports no dynamic tables for any source. Verifying or creating a rev
 * table throws NotSupportedException, so only entries from other sources could reach those calls.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    class TmsDynamicTableDao : IDynamicTableDao
    {
        /// <summary>
        /// Always empty, whatever sourceId is given.
        /// </summary>
        public IEnumerable<HookedTableEntry> GetDynamicTables(IScopedConnection connection, Guid sourceId)
        {
            return Enumerable.Empty<HookedTableEntry>();
        }

        /// <summary>
        /// Throws for every input instead of returning false.
        /// </summary>
        public bool VerifyRevTable(IScopedConnection connection, HookedTableEntry tableEntry)
        {
            throw new NotSupportedException();
        }

        public void CreateRevTable(IScopedConnection connection, HookedTableEntry tableEntry)
        {
            throw new NotSupportedException();
        }
    }
}
