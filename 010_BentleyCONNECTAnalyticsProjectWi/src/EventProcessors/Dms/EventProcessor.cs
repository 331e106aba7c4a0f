/*
 * Assembles the hooked tables that the DMS multi-phase event processor watches and hands them to
 * the base class together with the connection set, batch size and scope. The common DMS tables
 * come first, then environment and project tables built from the connection set's data layer and
 * Tray1 connection, then transmittal and audit-trail tables when their feature flags are set, and
 * last any caller-supplied extras. The internal constructor also builds a phase-two table set,
 * which is the phase-one set again with extra phase-two tables appended. A small extension gives a
 * flag test that treats an empty flag as never set.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer;
using Tables = Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.EventProcessors.Dms
{
    static class ScopeFlagExtensions
    {
        /// <summary>
        /// True only when every bit of value is set in variable and value is non-zero; for example
        /// variable 0b0110 with value 0b0100 gives true, while value 0 gives false even though an
        /// all-zero mask is trivially contained.
        /// </summary>
        public static bool HasFlag(this MultiPhaseEventProcessorBase.ScopeFlags variable, MultiPhaseEventProcessorBase.ScopeFlags value)
        {
            return (variable & value) == value && value != 0;
        }
    }

    class EventProcessor
        : MultiPhaseEventProcessorBase
    {
        /// <summary>
        /// Public entry point that passes only the phase-one table set; extra table sources are
        /// reachable only through the internal constructor.
        /// </summary>
        public EventProcessor(IConnectionSet connectionSet, uint batchSize, Tables.DmsOptionalFeatures optionalFeatures, ScopeFlags scope = ScopeFlags.IncludeEverything)
            : base(GetTables(connectionSet, optionalFeatures), connectionSet, batchSize, scope)
        {
        }

        /// <summary>
        /// Because GetTables runs once here and again inside GetPhaseTwoTables, extraTableSource is
        /// invoked twice, once for each table set it contributes to.
        /// </summary>
        internal EventProcessor(IConnectionSet connectionSet,
                                uint batchSize,
                                Tables.DmsOptionalFeatures optionalFeatures,
                                ScopeFlags scope,
                                Func<Tables.HookedTableCollection> extraTableSource = null,
                                Func<Tables.HookedTableCollection> extraPhaseTwoTableSource = null)
            : base(GetTables(connectionSet, optionalFeatures, extraTableSource),
                   GetPhaseTwoTables(connectionSet, optionalFeatures, extraTableSource, extraPhaseTwoTableSource),
                   connectionSet,
                   batchSize,
                   scope)
        {
        }

        /// <summary>
        /// Concat is lazy, so the combined sequence is only enumerated when the new
        /// HookedTableCollection consumes it; entries keep the order in which they are appended.
        /// </summary>
        private static Tables.HookedTableCollection GetTables(
                    IConnectionSet connectionSet,
                    Tables.DmsOptionalFeatures optionalFeatures,
                    Func<Tables.HookedTableCollection> extraTableSource = null)
        {
            var privateDataLayer = connectionSet.DataLayer;
            // Environment and project tables are built per connection set from the private data
            // layer and this connection, unlike the static Dms, DmsTms and DmsAuditTrail
            // collections.
            var tray1Connection = connectionSet.Tray1.Connection;
            IEnumerable<Tables.HookedTableEntry> allTables
                = Tables.HookedTableCollection.Dms.All
                    .Concat(Tables.HookedTableCollection.DmsEnv(privateDataLayer, tray1Connection).All)
                    .Concat(Tables.HookedTableCollection.DmsProj(privateDataLayer, tray1Connection).All);
            // Transmittal tables join the set only when the TransmittalsTables feature bit is set;
            // with neither optional bit set, only the common, environment and project tables
            // remain.
            if (optionalFeatures.HasFlag(Tables.DmsOptionalFeatures.TransmittalsTables))
            {
                allTables = allTables.Concat(Tables.HookedTableCollection.DmsTms.All);
            }
            if (optionalFeatures.HasFlag(Tables.DmsOptionalFeatures.AuditTrailTables))
            {
                allTables = allTables.Concat(Tables.HookedTableCollection.DmsAuditTrail.All);
            }

            // A null source means no extra tables; otherwise the delegate is called here and its
            // entries are appended after the optional feature tables.
            if (extraTableSource != null)
            {
                allTables = allTables.Concat(extraTableSource().All);
            }

            return new Tables.HookedTableCollection(allTables);
        }

        /// <summary>
        /// Phase two sees every phase-one table, rebuilt by a fresh GetTables call, plus the
        /// optional phase-two extras appended at the end.
        /// </summary>
        private static Tables.HookedTableCollection GetPhaseTwoTables(
                    IConnectionSet connectionSet,
                    Tables.DmsOptionalFeatures optionalFeatures,
                    Func<Tables.HookedTableCollection> extraTableSource = null,
                    Func<Tables.HookedTableCollection> extraPhaseTwoTableSource = null)
        {
            IEnumerable<Tables.HookedTableEntry> entries
                = GetTables(connectionSet, optionalFeatures, extraTableSource).All;
            if (extraPhaseTwoTableSource != null)
            {
                entries = entries.Concat(extraPhaseTwoTableSource().All);
            }
            return new Tables.HookedTableCollection(entries);
        }
    }
}
