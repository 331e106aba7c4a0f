using System;
using System.Collections.Generic;
using System.Linq;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts
{
    internal abstract class RevTableDeployScriptSourceAbc : IDeployScriptSource
    {
        protected readonly ISchemaWisdom m_schemaWisdom;

        protected RevTableDeployScriptSourceAbc(DatabaseType databaseType)
        {
            DatabaseType = databaseType;
            m_schemaWisdom = SchemaWisdomFactory.GetWisdom(databaseType);
        }

        /// <summary>
        /// Type of database server this object is intended for
        /// </summary>
        public DatabaseType DatabaseType { get; private set; }

        /// <summary>
        /// A list of tables whose scripts are instrumented by this script source
        /// </summary>
        public abstract IList<HookedTableEntry> GetTables(IScopedConnection connection, bool forBaseTableValidation = false);

        /// <summary>
        /// Returns a list of conditionalized deploy scripts, for all tables associated with this object.
        /// </summary>
        public virtual IList<ConditionalDeployScripts> GetDeployScripts(IScopedConnection connection)
        {
            IList<HookedTableEntry> tables = GetTables(connection);
            List<DbObject> allObjects =
                tables
                    .SelectMany(t => m_schemaWisdom.GetObjectsForInstrumentedTable(connection, t.TableInfo, true))
                    .ToList()
                ;

            var retVal = allObjects
                .Select(o => o.GetConditionalCreateScripts())
                .ToList()
                ;

            return retVal;
        }

        /// <summary>
        /// Returns a list of conditionalized statements that (when executed) would make all the tables associated with this
        /// object disappear from the given database.
        /// </summary>
        public IList<ConditionalDeployScripts> GetUndeployScripts(IScopedConnection connection)
        {
            IList<HookedTableEntry> tables = GetTables(connection);
            List<DbObject> allObjects =
                tables
                    .SelectMany(t => m_schemaWisdom.GetObjectsForInstrumentedTable (connection, t.TableInfo, false))
                    .ToList()
                ;

            // Reversing the objects in a list is important: child objects need to be deleted before parents
            // since Oracle or SQL Server will not drop a table if it's being referenced by another object.
            // (like for example, a table with a trigger)
            allObjects.Reverse();

            var retVal = allObjects
                .Select(o => o.GetConditionalDropScripts())
                .ToList()
                ;

            return retVal;
        }

        /// <summary>
        /// Returns a list of verification queries that check for presence of all real tables (that is, not aliases) for this object
        /// </summary>
        public virtual IList<string> GetDeployedTableVerificationScripts(IScopedConnection connection, string parameterName)
        {
            List<HookedTableEntry> tables = GetTables(connection).Where(t => !t.TableInfo.MissingTable).ToList();
            List<DbObject> allObjects =
                tables
                    .SelectMany(t => m_schemaWisdom.GetObjectsForInstrumentedTable(connection, t.TableInfo, false))
                    .ToList()
                ;

            List<string> retVal = allObjects
                .Select(o => o.GetCheckExistsScript(parameterName))
                .ToList()
                ;

            return retVal;
        }

        /// <summary>
        /// Returns a list of verification queries that check for presence of all base tables for this object
        /// </summary>
        public IList<string> GetBaseTableVerificationScripts(IScopedConnection connection, string parameterName)
        {
            List<string> retVal = GetTables(connection, true).Where(t => !t.TableInfo.MissingTable)
                .Select(t => m_schemaWisdom.GetObjectVerificationScript( DbObjectType.Table, t.TableInfo.Name, parameterName, CheckType.Exists))
                .ToList()
                ;

            return retVal;
        }
    }
}
