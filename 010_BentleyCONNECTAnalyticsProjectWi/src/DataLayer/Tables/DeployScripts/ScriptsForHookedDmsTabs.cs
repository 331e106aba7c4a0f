using System;
using System.Collections.Generic;
using System.Linq;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils;
using System.Collections;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts
{
    /// <summary>
    /// Provides deploy scripts for our dms tables
    /// </summary>
    internal class ScriptsForHookedDmsTabs : RevTableDeployScriptSourceAbc
    {
        /// <summary>
        /// Get the list of hooked tables
        /// </summary>
        private readonly IList<HookedTableEntry> m_getTables;
        private readonly IList<ConditionalDeployScripts> m_deployExtra = new List<ConditionalDeployScripts>();
        private readonly IList<Func<string, IEnumerable<string>>> m_verifyExtra = new List<Func<string, IEnumerable<string>>>();

        /// <summary>
        /// Construct the object
        /// </summary>
        /// <param name="databaseType"></param>
        /// <param name="optionalFeatures"></param>
        public ScriptsForHookedDmsTabs(DatabaseType databaseType, DmsOptionalFeatures optionalFeatures)
            : base(databaseType)
        {
#pragma warning disable 0618 // DmsTms tables are "obsolete" but still needed
            var tables = HookedTableCollection.Dms.All.ToList();

            if (optionalFeatures.HasFlag(DmsOptionalFeatures.TransmittalsTables))
            {
                tables = tables.Concat(HookedTableCollection.DmsTms.All).ToList();
            }
            
            if (optionalFeatures.HasFlag(DmsOptionalFeatures.AuditTrailTables))
            {
                tables = tables.Concat(HookedTableCollection.DmsAuditTrail.All).ToList();
            }
            else
            {
                // This enables us to detect the presence of the AuditTrail table and perform a rewash
                // If it exists and we haven't been requested to deploy it
                // BEWARE : IT IS IMPERATIVE THAT THIS HAPPEN BEFORE AUDITTRAIL TABLE IS DEPLOYED IN API UPGRADE
                var attriggers = HookedTableCollection.DmsAuditTrail.All.SelectMany(t => m_schemaWisdom.GetObjectsForInstrumentedTable(null, t.TableInfo, false).Where(o => o.ObjectType == SchemaUtils.DbObjectType.Trigger)).ToList();
                Func<string, IEnumerable<string>> f = (paramn) => attriggers.Select((o) => o.GetCheckExistsScript(paramn, SchemaUtils.CheckType.NotExists)).ToList();
                m_verifyExtra.Add(f);
                m_deployExtra = attriggers.Select(o => o.GetConditionalDropScripts()).ToList();

                var deleteStatusRows = @"delete from rev_inventory_status where o_objtypeid in (select o_objtypeid from rev_object_types where o_objtypename = N'ProjectWise.AuditLogEntry')";
                var deExtra = new ConditionalDeployScripts((string)null, (string)null, new[] { deleteStatusRows });
                m_deployExtra.Add(deExtra);

            }

            this.m_getTables = tables;
        }

        /// <summary>
        /// Construct the object
        /// </summary>
        /// <param name="databaseType"></param>
        /// <param name="tables"></param>
        public ScriptsForHookedDmsTabs(DatabaseType databaseType, IEnumerable<HookedTableEntry> tables)
            : base(databaseType)
        {
            this.m_getTables = new List<HookedTableEntry>(tables);
        }

        /// <summary>
        /// Get our tables
        /// </summary>
        /// <param name="connection">db connection</param>
        /// <param name="forBaseTableValidation"> </param>
        /// <returns>our tables</returns>
        public override IList<HookedTableEntry> GetTables(IScopedConnection connection, bool forBaseTableValidation = false)
        {
            if (forBaseTableValidation)
            {
                return m_getTables.Where(t => t.TableInfo.IsBaseOriginal).ToList();
            }
            else
            {
                return this.m_getTables;
            }
        }

        public override IList<ConditionalDeployScripts> GetDeployScripts(IScopedConnection connection)
        {
            return base.GetDeployScripts(connection).Concat(m_deployExtra).ToList();
        }

        public override IList<string> GetDeployedTableVerificationScripts(IScopedConnection connection, string parameterName)
        {
            return base.GetDeployedTableVerificationScripts(connection, parameterName).Concat(m_verifyExtra.SelectMany(f => f(parameterName))).ToList();
        }
    }
}
