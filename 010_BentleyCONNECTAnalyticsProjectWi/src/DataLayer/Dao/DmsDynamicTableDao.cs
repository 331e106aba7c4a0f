/*
 * DmsDynamicTableDao routes every call through InvokeLoggingErrors, passing the connection and the
 * calling method, and forwards it to one DmsDynamicTableDaoImpl. The impl finds DMS tables at run
 * time by source id. Document environment attribute tables come from dms_tabs, and project type
 * tables come from ODS class metadata. Each returned row becomes a HookedTable wrapped in a
 * HookedTableEntry that carries a feed name and an event processor factory. Verifying and creating
 * revision tables both build a ScriptsForSingleDynamicTable for one entry and pass it to
 * DbSchemaDeployer.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.Oracle;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.SqlServer;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms.Phase2;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Phase2;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    /// <summary>
    /// Holds a single impl for every database type. The type is handed to the impl, which uses it
    /// only to build and verify deploy scripts.
    /// </summary>
    internal class DmsDynamicTableDao: IDynamicTableDao
    {
        private readonly DmsDynamicTableDaoImpl m_impl;

        public DmsDynamicTableDao(DatabaseType databaseType)
        {
            m_impl = new DmsDynamicTableDaoImpl(databaseType);
        }

        /// <summary>
        /// The impl is exposed publicly, so calls made directly on it skip the error logging done
        /// by this wrapper.
        /// </summary>
        public DmsDynamicTableDaoImpl Impl
        {
            get { return m_impl; }
        }

        public IEnumerable<HookedTableEntry> GetDynamicTables(IScopedConnection connection, Guid sourceId)
        {
            return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.GetDynamicTables(connection, sourceId));
        }

        public bool VerifyRevTable(IScopedConnection connection, HookedTableEntry tableEntry)
        {
            return this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.VerifyRevTable(connection, tableEntry));
        }

        public void CreateRevTable(IScopedConnection connection, HookedTableEntry tableEntry)
        {
            this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () => Impl.CreateRevTable(connection, tableEntry));
        }
    }

    class DmsDynamicTableDaoImpl
    {
        public DatabaseType DatabaseType { get; set; }

        public DmsDynamicTableDaoImpl(DatabaseType databaseType)
        {
            DatabaseType = databaseType;
        }

        /// <summary>
        /// Matches sourceId against the two fixed source Guids below. Any other value returns an
        /// empty sequence instead of throwing. The recognized sources return lists that are fully
        /// read inside ScopedCommand.Process before returning.
        /// </summary>
        public IEnumerable<HookedTableEntry> GetDynamicTables(IScopedConnection connection, Guid sourceId)
        {
            if (sourceId == TableSourceDocumentEnvironments)
            {
                return GetEnvironmentTables(connection);
            }
            if (sourceId == TableSourceProjectTypes)
            {
                return GetProjectTables(connection);
            }

            // unrecognized table source, return no tables
            return Enumerable.Empty<HookedTableEntry>();
        }

        /// <summary>
        /// Builds a new Guid from the literal on each access. Guid equality compares by value, so
        /// the checks in GetDynamicTables still match.
        /// </summary>
        public static Guid TableSourceDocumentEnvironments { get { return new Guid("{733B5813-39F2-4096-BDC9-8A28F3F3520A}"); } }
        public static Guid TableSourceProjectTypes { get { return new Guid("{1311F713-9063-4c93-82C0-6F6D35C31CE1}"); } }

        /// <summary>
        /// Each row of dms_tabs names one table. Its key column is a_attrno, and the last array
        /// passed to HookedTable lists a_attrno, o_projectno and o_itemno. The feed name appends
        /// the table name, for example a table named t gives "ProjectWise.DocumentAttrData.t".
        /// </summary>
        private static IEnumerable<HookedTableEntry> GetEnvironmentTables(IScopedConnection connection)
        {
            List<HookedTableEntry> results = new List<HookedTableEntry>();
            ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = "select o_tabname from dms_tabs";
                using (var reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        var tableName = reader.GetString(0);
                        var table = new HookedTable(tableName, new[] {"a_attrno"}, 
                            false, true, RequiredTriggers.Regular, StoredProcedureType.SnapshotAndEnqueue, null,
                            false, false, true, false, null,
                            false, null, new []{"a_attrno", "o_projectno", "o_itemno"});
                        var tableEntry = new HookedTableEntry(table, $"ProjectWise.DocumentAttrData.{table.Name}", (tabInfo, api)=>new EnvAttrEventProcessor(tabInfo, api), null);
                        results.Add(tableEntry);
                    }
                }
            });
            return results;
        }

        private static IEnumerable<HookedTableEntry> GetProjectTables(IScopedConnection connection)
        {
            List<HookedTableEntry> results = new List<HookedTableEntry>();
            ScopedCommand.Process(connection, cmd =>
            {
                // Keeps only classes linked through ODS_CLASSQUALIFIER to the qualifier named
                // AAQUAL_PROJECTTYPE. The instance column of each class's key attribute, reached
                // through KEYID and ODS_ATTRDB, becomes the table's single key column.
                cmd.CommandText = "select c.TABLENAME, ad.INSTCOLUMN, c.CLASSID\r\n" +
                                  "from ods_class c\r\n" +
                                  "join ODS_CLASSQUALIFIER cq on cq.CLASSID = c.CLASSID\r\n" +
                                  "join ODS_QUALIFIER q on cq.QUALID = q.QUALID\r\n" +
                                  "join ODS_ATTRIBUTE a on a.ATTRID = c.KEYID\r\n" +
                                  "join ODS_ATTRDB ad on ad.ATTRID = a.ATTRID\r\n" +
                                  "where q.QUALNAME = 'AAQUAL_PROJECTTYPE'";
                using (var reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        string tableName = reader.GetString(0);
                        string column = reader.GetString(1);
                        int classId = reader.GetInt32(2);
                        var table = new HookedTable(tableName, new[] { column },
                            false, true, RequiredTriggers.Regular, StoredProcedureType.SnapshotAndEnqueue, null,
                            false, false, true, false, null,
                            false, null, null);
                        // Names the feed by class id rather than table name, so class id 12 gives
                        // "ProjectWise.ProjectProperties.12". Unlike environment tables, the last
                        // HookedTable argument here is null.
                        var tableEntry = new HookedTableEntry(table, $"ProjectWise.ProjectProperties.{classId}", (tabInfo, api) => new ProjectPropertiesEventProcessor(tabInfo, api), null);
                        results.Add(tableEntry);
                    }
                }
            });
            return results;

        }

        /// <summary>
        /// Verifies only this one table's revision schema. The pkChanged result from the deployer
        /// is discarded, so callers see just the boolean outcome.
        /// </summary>
        public bool VerifyRevTable(IScopedConnection connection, HookedTableEntry tableEntry)
        {
            var tableDeployScripts = new ScriptsForSingleDynamicTable(DatabaseType, tableEntry);
            bool pkChanged;
            return DbSchemaDeployer.VerifyRevTables(DatabaseType, connection, new[] {tableDeployScripts}, out pkChanged);
        }

        /// <summary>
        /// Builds the same single-table script set as VerifyRevTable and hands it to
        /// DbSchemaDeployer to create the revision table.
        /// </summary>
        public void CreateRevTable(IScopedConnection connection, HookedTableEntry tableEntry)
        {
            var tableSchemaAndScripts = new ScriptsForSingleDynamicTable(DatabaseType, tableEntry);
            DbSchemaDeployer.CreateRevTables(connection, new[] { tableSchemaAndScripts });
        }
    }

}
