/*
 * Builds the database objects and SQL text that instrument a tracked table, and leaves every
 * dialect-specific piece to subclasses: type names, prefixes, object names, individual scripts and
 * column lookup. GetObjectsForInstrumentedTable can read and reshape the table's columns, then
 * gathers the subclass hooks' types, revision table, triggers and stored procedures in creation
 * order. MakeSnapshotStoredProcFromPart gives subclasses the shared body of a keyset-paged
 * snapshot query, adapted through VarPrefix and the ToAggregatable/ToAggregated hooks.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using System.Text;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils
{
    internal abstract class SchemaWisdomAbc : ISchemaWisdom
    {
        public abstract string GetXmlDataType();
        public abstract string ParamPrefix { get; }
        /// <summary>
        /// With a ParamPrefix of ":", the name "id" becomes ":id".
        /// </summary>
        public string DecorateParam(string param) { return $"{ParamPrefix}{param}"; }

        public abstract string VarPrefix { get; } 

        public abstract string FinalProcessStatement(string statement);

        public abstract string GetObjectVerificationScript(DbObjectType objectType, string objectName, string parameterName, CheckType checkType);
        public abstract string GetTriggerName(string table, TriggerType type);
        public abstract string GetSnapProcedureName(string table);
        public abstract string GetCaptureEnqueueProcedureName(string table);

        public abstract string GetRevTableName(string table);

        protected abstract DbObject GetSatelliteRevTable(HookedTable table, ICollection<DbColumnInfo> columns);
        protected abstract IList<DbObject> GetSatelliteRevTypes(HookedTable table, ICollection<DbColumnInfo> columns);

        protected abstract IList<DbObject> GetSatelliteTriggers(HookedTable table, ICollection<DbColumnInfo> columns);
        protected abstract DbObject GetSatelliteSnapshotStoredProc(HookedTable table, ICollection<DbColumnInfo> columns);
        protected abstract DbObject GetSatelliteCaptureEnqueueStoredProc(HookedTable table, ICollection<DbColumnInfo> columns);

        public abstract IList<DbColumnInfo> GetTableColumns(IScopedConnection scopedConnection, string tableName);
        

        /// <summary>
        /// For a dynamic table the list holds a non-nullable o_xml column first, then the id
        /// columns. Those are matched case-insensitively and kept in the order GetTableColumns
        /// returned them, not in IdCols order. An IdCols name with no matching column is simply
        /// absent. Ignored columns are filtered last from either list, so an id column that is also
        /// ignored is dropped.
        /// </summary>
        private IList<DbColumnInfo> GetSatelliteRevTableColumns(IScopedConnection connection, HookedTable table)
        {
            var cols = GetTableColumns(connection, table.Name);
            IList<DbColumnInfo> finalCols;
            if (table.IsDynamic)
            {
                var prependCols = new List<DbColumnInfo>
                                {
                                    new DbColumnInfo { Name = "o_xml", DataType = GetXmlDataType(), IsNullable = false}
                                };
                prependCols.AddRange(cols.Where(c => table.IdCols.Any(ic => ic.Equals(c.Name, StringComparison.InvariantCultureIgnoreCase))));

                finalCols = prependCols;
            }
            else
            {
                finalCols = cols;
            }

            // remove ignored cols
            finalCols = finalCols.Where(c => !table.IgnoredCols.Contains(c.Name)).ToList();

            return finalCols;
        }

        public abstract string GetObjectDropIfExistsStatement(DbObjectType objectType, string objectName);
        public abstract void FixParameterBinding(DbCommand cmd);
        public abstract void AddCursorParam(DbCommand cmd);
        public abstract void FillParameterFromValue(DbParameter param, object value);

        /// <summary>
        /// When forCreation is false the connection is not queried, and every hook receives an
        /// empty column array. Types are added before the revision table and procedures after it.
        /// Triggers are skipped when NeededTriggers is None, and each procedure is added only if
        /// its flag is set, so both flags yield both procedures.
        /// </summary>
        public DbObject[] GetObjectsForInstrumentedTable(IScopedConnection connection, HookedTable table, bool forCreation)
        {
            var columns = forCreation ? GetSatelliteRevTableColumns(connection, table) : new DbColumnInfo[0];


            // sorted based on creation dependency
            var deployScripts = GetSatelliteRevTypes(table, columns).ToList();

            deployScripts.Add(GetSatelliteRevTable(table, columns));

            if (table.NeededTriggers != RequiredTriggers.None)
            {
                var triggers = GetSatelliteTriggers(table, columns);
                deployScripts.AddRange(triggers);
            }

            if (table.StoredProcType.HasFlag(StoredProcedureType.SnapshotFromId))
            {
                var snapshotStoredProcObject = GetSatelliteSnapshotStoredProc(table, columns);
                deployScripts.Add(snapshotStoredProcObject);
            }


            if (table.StoredProcType.HasFlag(StoredProcedureType.Enqueue))
            {
                var enqueueProcObject = GetSatelliteCaptureEnqueueStoredProc(table, columns);
                deployScripts.Add(enqueueProcObject);
            }


            return deployScripts.ToArray();
        }

        /// <summary>
        /// Applies FinalProcessStatement to each statement, keeping the input order.
        /// </summary>
        public string[] FinalProcessStatements(IEnumerable<string> statements)
        {
            return statements.Select(FinalProcessStatement).ToArray();
        }

        /// <summary>
        /// Per-IdType hooks around the max() aggregation in the snapshot query; by default they
        /// return the expression unchanged.
        /// </summary>
        protected virtual string ToAggregatable(IdType type, string expression) { return expression; }
        protected virtual string ToAggregated(IdType type, string expression) { return expression; }

        /// <summary>
        /// Returns the query's lines from its FROM clause through ORDER BY, so the select list must
        /// precede them. The text uses the variables {VarPrefix}id0..id(n-1) as the page cursor and
        /// {VarPrefix}sz as the page size. cols must not be empty, because cols[0] is read.
        /// </summary>
        protected List<string> MakeSnapshotStoredProcFromPart(string tableName, SortingColumn[] cols)
        {
            var orderings = cols.Select(c => c.Name).ToList();

            var result = new List<string>();

            // Alias r is the outer copy of the table that yields the full rows of the page.
            result.Add($"from {tableName} r");

            // Builds the single row r5 holding the first (rn = 1) and last (rn = lr) sort key of
            // the page. Each case leaves one non-null value per column, and max collapses the page
            // to one row, so the join does not multiply rows.
            var aggSels = orderings.Select((s, i) =>
                                           {
                string inner = ToAggregatable(cols[i].IdType,
                                              $"r4.i{i}");
                                               string p1 = ToAggregated(cols[i].IdType,
                                                                        $"max (case when r4.rn = 1 then {inner} end)");
                                               string p2 = ToAggregated(cols[i].IdType,
                                                                        $"max (case when r4.rn = r4.lr then {inner} end)");

                                               return $"{p1} i{i}b, {p2} i{i}e";
                                           }).ToList();
            result.Add($"join (select {String.Join(",", aggSels)}");

            var skSels = orderings.Select((s, i) => $"r3.i{i}").ToList();
            // lr is the highest row number over the whole window, i.e. the page's row count; three
            // rows give lr = 3.
            result.Add($"from (select {String.Join(",", skSels)}, r3.rn, MAX(r3.rn) OVER () lr from (");

            var innerSelection = orderings.Select((s, i) => $"{s} i{i}").ToList();
            // The doubled braces leave a literal {0} placeholder, filled with r2 here and with r
            // at the final ORDER BY, so one list serves both.
            var orderingSel = cols.Select(c => $"{{0}}.{c.Name} {(c.Order==OrderingDirection.Ascending?"asc":"desc")}").ToList();

            var orderBy = String.Format(String.Join(",", orderingSel), "r2");
            result.Add($"select {String.Join(",", innerSelection)}, ROW_NUMBER() OVER (ORDER BY {String.Join(",", orderBy)}) rn");

            var sb = new StringBuilder();
            // Keyset predicate. For a asc, b desc and prefix "@" it reads "r2.a > @id0 or r2.a =
            // @id0 and r2.b < @id1". Since and binds tighter than or, this selects rows strictly
            // after the cursor in sort order.
            for(int i = 0;i < cols.Length;i++)
            {
                if (i > 0)
                {
                    sb.Append(" or ");
                    for (int j = 0; j < i; j++)
                    {
                        sb.AppendFormat("r2.{0} = {2}id{1} and ", cols[j].Name, j, VarPrefix);
                    }
                }

                sb.AppendFormat("r2.{0} {2} {3}id{1}", cols[i].Name, i, cols[i].Order == OrderingDirection.Ascending? ">":"<",VarPrefix);
            }

            // A null @id0 starts the first page, taking rows whose first sort column is not null.
            result.Add($"from {tableName} r2  where {VarPrefix}id0 is null and r2.{cols[0].Name} is not null or {sb}");

            // Keeps the first sz rows in sort order; the closing aliases end the nested selects
            // r3, r4 and r5.
            result.Add($") r3 where r3.rn <= {VarPrefix}sz ) r4 ) r5");

            var start1 = new StringBuilder();
            var end1 = new StringBuilder();

            string prev = null;
            // Same expansion against r5, but inclusive on the last column and with reversed
            // operators for the end bound. For a asc, b desc: start "r.a > r5.i0b or r.a = r5.i0b
            // and r.b <= r5.i1b", end "r.a < r5.i0e or r.a = r5.i0e and r.b >= r5.i1e". Together
            // they select every row between the page's first and last key, both included.
            for (int i = 0; i < cols.Length; i++)
            {
                SortingColumn c = cols[i];

                string dir1 = c.Order == OrderingDirection.Ascending ? ">" : "<";
                string dir2 = c.Order == OrderingDirection.Ascending ? "<" : ">";

                if (prev != null)
                {
                    start1.Append(" or ");
                    end1.Append(" or ");
                    for (int j = 0; j < i; j++)
                    {
                        start1.AppendFormat("r.{0} = r5.i{1}b and ", cols[j].Name, j);
                        end1.AppendFormat("r.{0} = r5.i{1}e and ", cols[j].Name, j);
                    }
                }


                if (i == cols.Length - 1)
                {
                    start1.AppendFormat("r.{0} {1}= r5.i{2}b", c.Name, dir1,i);
                    end1.AppendFormat("r.{0} {1}= r5.i{2}e", c.Name, dir2, i);
                }
                else
                {
                    start1.AppendFormat("r.{0} {1} r5.i{2}b", c.Name,dir1,i);
                    end1.AppendFormat("r.{0} {1} r5.i{2}e", c.Name, dir2, i);
                }

                prev = c.Name;
            }

            // The parentheses keep each bound's or/and chain separate. An empty page leaves r5 all
            // null, so every comparison is unknown and no rows join.
            result.Add($"on ({start1}) and ({end1})");

            // The result is ordered the same way as the row numbering that formed the page.
            var order = String.Format(String.Join(",", orderingSel), "r");
            result.Add($"ORDER BY {order};");

            return result;
        }
    }
}
