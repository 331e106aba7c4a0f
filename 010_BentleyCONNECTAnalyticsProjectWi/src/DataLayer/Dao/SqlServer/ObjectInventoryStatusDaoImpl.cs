/*
 * Tracks inventory progress per object type in rev_inventory_status. Each row holds a Y/N
 * completion flag, a three-part resume position (o_lastid1..3) stored as text, processed and
 * expected counts, and a maximum union ordinal. InitInventoryProgress creates a type's row once,
 * seeding the expected count from the table's current row count. RecordInventoryProgress then
 * moves the resume position forward only if the stored position still equals the one the caller
 * last saw. RecordInventoryComplete sets the flag and clears the position. GetObjectStatus turns
 * the stored text back into ObjectIdVal values, using the same encodings RecordInventoryProgress
 * writes. The union-ordinal methods store per-type ordinals and later read the lowest one across a
 * set of tables.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.Linq;
using System.Text;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.SqlServer
{
    internal class ObjectInventoryStatusDaoImpl : IObjectInventoryStatusDao
    {
        /// <summary>
        /// Returns null when the type has no status row yet, which callers can use to tell "not
        /// initialised" apart from "initialised with no position".
        /// </summary>
        public ObjectInventoryStatusDaoEntry GetObjectStatus(IScopedConnection connection, UInt64 typeId)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                //language=TSQL
                cmd.CommandText = $@"
                            select [o_iscomplete], [o_lastid1], [o_lastid2], [o_lastid3] from [rev_inventory_status] where [o_objtypeid] = @typeid;";

                var argTypeId = cmd.CreateParameter();
                argTypeId.ParameterName = "@typeid";
                argTypeId.Direction = ParameterDirection.Input;
                argTypeId.Value = (Decimal)typeId;
                cmd.Parameters.Add(argTypeId);

                using (DbDataReader reader = cmd.ExecuteReader())
                {
                    if (!reader.Read())
                        return null;

                    // The flag is stored as text, and only "Y" in either case counts as complete;
                    // any other value reads as false.
                    bool isComplete = string.Equals(reader.GetString(0), "Y", StringComparison.InvariantCultureIgnoreCase);

                    // A null o_lastid1 means no position is stored, either because nothing has
                    // been recorded yet or because RecordInventoryComplete cleared it, and
                    // lastValues is then null. Otherwise each column is decoded by its shape: a DB
                    // null becomes a default ObjectIdVal, text with ':' is parsed as a round-trip
                    // DateTime, text with '-' as a Guid, and anything else as an unsigned integer.
                    // The colon test must come first, because the "o" date format also contains
                    // '-'. For example, "42" has neither character, so it becomes an Id of 42.
                    var lastValues = reader.IsDBNull(1)
                        ? null
                        : Enumerable.Range(1, 3).Select(i => reader.IsDBNull(i) ? "null" : reader.GetString(i))
                            .Select(s =>
                                s == "null" ? new ObjectIdVal()
                                    : s.Contains(':') ? new ObjectIdVal(DateTime.Parse(s, null, DateTimeStyles.RoundtripKind))
                                    : s.Contains('-') ? new ObjectIdVal(Guid.Parse(s))
                                    : new ObjectIdVal(Convert.ToUInt64(s))
                            )
                            .ToArray()
                        ;

                    return new ObjectInventoryStatusDaoEntry(typeId, isComplete, lastValues);
                }
            });
        }

        public Dictionary<UInt64, Boolean> GetIsCompletedForKnownObjects(IScopedConnection connection)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                //language=TSQL
                cmd.CommandText = $@"
                            select [o_objtypeid], [o_iscomplete] from [rev_inventory_status];";

                // Dictionary.Add throws if the same type id comes back twice.
                Dictionary<UInt64, Boolean> result = new Dictionary<ulong, bool>();

                using (DbDataReader reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        result.Add((UInt64) reader.GetDecimal(0), string.Equals(reader.GetString(1), "Y", StringComparison.InvariantCultureIgnoreCase));
                    }
                }

                return result;
            });
        }

        public Tuple<UInt64, UInt64> GetProgress(IScopedConnection connection)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                //language=TSQL
                cmd.CommandText = $@"
                            select sum([o_count_processed]), sum([o_count_expected]) from [rev_inventory_status];";

                using (DbDataReader reader = cmd.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        // SUM over zero rows still returns one row, holding NULLs, so an empty
                        // status table is reported as (0, 0) rather than failing in GetDecimal.
                        // The tuple is (processed, expected).
                        if (reader.IsDBNull(0))
                            return Tuple.Create(0UL, 0UL);
                        else
                            return Tuple.Create((UInt64) reader.GetDecimal(0), (UInt64) reader.GetDecimal(1));
                    }
                }

                return Tuple.Create(0UL, 0UL);
            });
        }

        public bool InitInventoryProgress(IScopedConnection connection, UInt64 typeId, HookedTable table)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                //language=TSQL
                string exprIndCount = $@"
                    insert into [rev_inventory_status] 
                            ([o_objtypeid], [o_iscomplete], [o_count_processed], [o_count_expected]) 
                    select @typeid, N'N', 0, (select count(*) from {table.Name})
                    where not exists (select null from [rev_inventory_status] with (TABLOCKX) where [o_objtypeid] = @typeid);
                    set @wasDone = case when @@ROWCOUNT = 1 then N'Y' else N'N' end;";

                cmd.CommandText = exprIndCount;

                var argTypeId = cmd.CreateParameter();
                argTypeId.ParameterName = "@typeid";
                argTypeId.Direction = ParameterDirection.Input;
                argTypeId.Value = (Decimal) typeId;
                cmd.Parameters.Add(argTypeId);

                var argWasDone = cmd.CreateParameter();
                argWasDone.ParameterName = "@wasDone";
                argWasDone.DbType = DbType.String;
                // Size must be set on a string output parameter so the provider allots room for
                // the one-character "Y" or "N".
                argWasDone.Size = 2;
                argWasDone.Direction = ParameterDirection.Output;
                cmd.Parameters.Add(argWasDone);

                cmd.ExecuteNonQuery();

                var wasDone = (argWasDone.Value as string);
                bool result = string.Equals(wasDone, "Y", StringComparison.InvariantCultureIgnoreCase);

                return result;
            });
        }

        public Boolean RecordInventoryProgress(IScopedConnection connection, UInt64 typeId, ObjectIdVal[] objectIds, ObjectIdVal[] prevLastIds, UInt64 countProcessed)
        {
            // Both position arrays must hold exactly three parts. A null prevLastIds means the
            // caller expects no position to be stored yet.
            if (objectIds == null)
                throw new ArgumentNullException(nameof(objectIds));

            if (objectIds.Length != 3)
                throw new ArgumentException("objectIds must have 3 values");

            if (prevLastIds != null && prevLastIds.Length != 3)
                throw new ArgumentException("prevLastIds must have 3 values");

            // Works as a compare-and-set. The update matches only when the stored position equals
            // prevLastIds, so it returns true when exactly one row changed. A false result means
            // the position had moved or the row is missing, and in that case countProcessed is not
            // added.
            return ScopedCommand.Process(connection, cmd =>
            {
                var argTypeId = cmd.CreateParameter();
                argTypeId.ParameterName = "@typeid";
                argTypeId.Direction = ParameterDirection.Input;
                argTypeId.Value = (Decimal)typeId;
                cmd.Parameters.Add(argTypeId);

                var argCountProcessed = cmd.CreateParameter();
                argCountProcessed.ParameterName = "@countProcessed";
                argCountProcessed.Direction = ParameterDirection.Input;
                argCountProcessed.Value = (Decimal)countProcessed;
                cmd.Parameters.Add(argCountProcessed);

                for (int i = 0; i < 3; ++i)
                {
                    var argNewValue = cmd.CreateParameter();
                    argNewValue.ParameterName = $"@objid{i+1}";
                    argNewValue.DbType = DbType.String;
                    argNewValue.Direction = ParameterDirection.Input;
                    // New values are encoded the same way GetObjectStatus decodes them: Guid as
                    // lowercase "D", DateTime as "o", Id as a decimal string, and DBNull when the
                    // part is empty. When more than one is set, the order of precedence is Guid,
                    // then DateTime, then Id.
                    if (objectIds[i].Guid != null)
                        argNewValue.Value = objectIds[i].Guid.Value.ToString("D").ToLowerInvariant();
                    else if (objectIds[i].DateTime != null)
                        argNewValue.Value = objectIds[i].DateTime.Value.ToString("o"); // use ToString("o") if stored in datetime2 field
                    else if (objectIds[i].Id != null)
                        argNewValue.Value = objectIds[i].Id.Value.ToString();
                    else
                        argNewValue.Value = DBNull.Value;
                    cmd.Parameters.Add(argNewValue);
                }

                //language=TSQL
                cmd.CommandText = $@"update [rev_inventory_status]
                                        set [o_lastid1] = @objid1, [o_lastid2] = @objid2, [o_lastid3] = @objid3, [o_count_processed] = [o_count_processed] + @countProcessed
                                        where [o_objtypeid] = @typeid";

                if (prevLastIds == null)
                {
                    // With no previous position, only the first column is checked, matching
                    // GetObjectStatus, which treats a null o_lastid1 as "no position".
                    cmd.CommandText += " and [o_lastid1] is null;";
                }
                else
                {
                    for (int i = 0; i < 3; ++i)
                    {
                        // A null part needs "is null", because "= NULL" never matches in SQL.
                        if (prevLastIds[i].IsNull)
                        {
                            cmd.CommandText += $" and [o_lastid{i + 1}] is null";
                        }
                        else
                        {
                            // The expected old value is encoded exactly like the new values, so
                            // plain string equality matches what was stored. For example, a
                            // previous Id of 42 becomes "42" and matches a column holding "42".
                            cmd.CommandText += $" and [o_lastid{i + 1}] = @lastid{i + 1}";

                            var argLastValue = cmd.CreateParameter();
                            argLastValue.ParameterName = $"@lastid{i + 1}";
                            argLastValue.DbType = DbType.String;
                            argLastValue.Direction = ParameterDirection.Input;
                            if (prevLastIds[i].Guid != null)
                                argLastValue.Value = prevLastIds[i].Guid.Value.ToString("D").ToLowerInvariant();
                            else if (prevLastIds[i].DateTime != null)
                                argLastValue.Value = prevLastIds[i].DateTime.Value.ToString("o"); // use ToString("o") if stored in datetime2 field
                            else if (prevLastIds[i].Id != null)
                                argLastValue.Value = prevLastIds[i].Id.Value.ToString();
                            cmd.Parameters.Add(argLastValue);
                        }
                    }

                    cmd.CommandText += ";";
                }

                // @@ROWCOUNT must be read straight after the update, before any other statement
                // resets it.
                cmd.CommandText += "set @wasDone = case when @@ROWCOUNT = 1 then N'Y' else N'N' end;";

                var argWasDone = cmd.CreateParameter();
                argWasDone.ParameterName = "@wasDone";
                argWasDone.DbType = DbType.String;
                argWasDone.Size = 2;
                argWasDone.Direction = ParameterDirection.Output;
                cmd.Parameters.Add(argWasDone);

                cmd.ExecuteNonQuery();

                var wasDone = (argWasDone.Value as string);
                bool result = string.Equals(wasDone, "Y", StringComparison.InvariantCultureIgnoreCase);

                return result;
            });
        }

        public void RecordInventoryComplete(IScopedConnection connection, UInt64 typeId, UInt64 countProcessed)
        {
            ScopedCommand.Process(connection, cmd =>
            {
                //language=TSQL
                cmd.CommandText = $@"update [rev_inventory_status] set o_iscomplete = N'Y', o_lastid1 = null, o_lastid2 = null, o_lastid3 = null, [o_count_processed] = [o_count_processed] + @countProcessed where [o_objtypeid] = @typeid;";

                var argTypeId = cmd.CreateParameter();
                argTypeId.ParameterName = "@typeid";
                argTypeId.Direction = ParameterDirection.Input;
                argTypeId.Value = (Decimal)typeId;
                cmd.Parameters.Add(argTypeId);

                var argCountProcessed = cmd.CreateParameter();
                argCountProcessed.ParameterName = "@countProcessed";
                argCountProcessed.Direction = ParameterDirection.Input;
                argCountProcessed.Value = (Decimal)countProcessed;
                cmd.Parameters.Add(argCountProcessed);

                cmd.ExecuteNonQuery();
            });
        }

        /// <summary>
        /// Sets the ordinal on the type's existing row. If the type has no status row, the update
        /// changes nothing.
        /// </summary>
        public void RecordMaxUnionOrdinal(IScopedConnection connection, UInt64 typeId, UInt64 maxOrdinalNo)
        {
            Action<DbCommand> proc = cmd =>
            {
                //language=TSQL
                cmd.CommandText = $@"update [rev_inventory_status] set o_maxunionordinal =  @maxUnionOrdinal where [o_objtypeid] = @typeid;";

                var argTypeId = cmd.CreateParameter();
                argTypeId.ParameterName = "@typeid";
                argTypeId.Direction = ParameterDirection.Input;
                argTypeId.Value = (Decimal)typeId;
                cmd.Parameters.Add(argTypeId);

                var paramMaxUo = cmd.CreateParameter();
                paramMaxUo.ParameterName = "@maxUnionOrdinal";
                paramMaxUo.DbType = DbType.Decimal;
                paramMaxUo.Direction = ParameterDirection.Input;
                paramMaxUo.Value = (Decimal) maxOrdinalNo;
                cmd.Parameters.Add(paramMaxUo);

                cmd.ExecuteNonQuery();
            };

            ScopedCommand.Process(connection, proc);
        }

        /// <summary>
        /// Builds a MERGE whose source is a union of one select per non-pseudo table. Each select
        /// yields that table's type id only when the matching "&lt;name&gt;_rev" table has no rows.
        /// Matched status rows get the ordinal, and OUTPUT collects their type ids. There is no
        /// insert branch, so types without a status row are never returned. For example, if tables
        /// A (type 5, A_rev empty) and B (type 7, B_rev not empty) are passed, the source is {5}
        /// and the result is {5}.
        /// </summary>
        public HashSet<UInt64> RecordMaxUnionOrdinalsForEmptyTables(IScopedConnection connection, IDictionary<string, UInt64> objectTypeMap, IEnumerable<HookedTableEntry> tables, UInt64 maxOrdinalNo)
        {
            StringBuilder sb = new StringBuilder();

            //------------------
            // Source compilation
            sb.AppendLine(@"
                    merge [rev_inventory_status] with (TABLOCKX) as target 
                    using (");

            int added = 0;

            foreach (HookedTableEntry table in tables.Where(t => !t.TableInfo.IsPseudoTable))
            {
                // The post-increment puts "union all" before every select except the first.
                if (added++ > 0)
                    sb.AppendLine("union all");

                // objectTypeMap's indexer throws if a table's ObjectType has no entry.
                sb.AppendFormat("select {0} o_objtypeid where not exists (select null from {1}_rev)\r\n", objectTypeMap[table.ObjectType], table.TableInfo.Name);
            }
            // With no real tables, the USING clause would be empty and the MERGE invalid, so an
            // empty set is returned without touching the database.
            if (added == 0)
                return new HashSet<UInt64>();

            sb.AppendLine(@"
                         ) as source ([o_objtypeid]) 
                        on target.[o_objtypeid] = source.[o_objtypeid]
                    when matched then 
                        update set target.[o_maxunionordinal] = @maxUnionOrdinal
                    output inserted.[o_objtypeid];");

            //------------------
            // Execution
            HashSet<UInt64> results = new HashSet<UInt64>();
            ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = sb.ToString();

                var paramMaxUo = cmd.CreateParameter();
                paramMaxUo.ParameterName = "@maxUnionOrdinal";
                paramMaxUo.DbType = DbType.Decimal;
                paramMaxUo.Direction = ParameterDirection.Input;
                paramMaxUo.Value = (Decimal)maxOrdinalNo;
                cmd.Parameters.Add(paramMaxUo);

                using (DbDataReader reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        results.Add((UInt64) reader.GetDecimal(0));
                    }
                }
            });
            return results;
        }

        /// <summary>
        /// Reads the lowest stored ordinal across the given tables' types. The ordering puts NULL
        /// ordinals first, so if any listed type with a status row has no ordinal, the top row is
        /// NULL and the method returns false with 0. For example, ordinals 100 and 80 give true and
        /// 80, but 100 and NULL give false and 0. Types with no status row are not considered.
        /// </summary>
        public bool GetCompleteUnionOrdinal(IScopedConnection connection, IDictionary<string, UInt64> objectTypeMap, IEnumerable<HookedTableEntry> tables, out UInt64 maxSafeOrdinalNo)
        {
            UInt64 maxSafeOrdinalNoVar = 0;
            var isInvComplete = false;

            // Type ids are joined as literal text, such as "5,7", for the IN list.
            var types = string.Join(",", tables.Where(t => !t.TableInfo.IsPseudoTable).Select(t => objectTypeMap[t.ObjectType].ToString()));
            // No real tables means no types to check, so the method reports incomplete with 0.
            if (types.Length == 0)
            {
                maxSafeOrdinalNo = maxSafeOrdinalNoVar;
                return isInvComplete;
            }

            ScopedCommand.Process(connection, cmd =>
            {
                //language=TSQL
                cmd.CommandText = $@"select top 1 [o_maxunionordinal]
                                    from rev_inventory_status where o_objtypeid in ({types})
                                    order by (case when [o_maxunionordinal] is null then 0 else 1 end) asc,
                                        o_maxunionordinal asc;";

                using (DbDataReader reader = cmd.ExecuteReader())
                {
                    if (reader.Read() && !reader.IsDBNull(0))
                    {
                        maxSafeOrdinalNoVar = (UInt64) reader.GetDecimal(0);
                        isInvComplete = true;
                    }
                }
            });
            // The out parameter is copied from a local because an out parameter cannot be assigned
            // inside the lambda.
            maxSafeOrdinalNo = maxSafeOrdinalNoVar;
            return isInvComplete;
        }
    }
}
