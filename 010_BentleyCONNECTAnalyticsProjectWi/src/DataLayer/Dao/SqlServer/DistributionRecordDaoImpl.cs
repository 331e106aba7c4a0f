/*
 * Stores and reads distribution records in the SQL Server table rev_distr_records through commands
 * run on a caller-supplied scoped connection. An insert adds a row only when no row has the same
 * ordinal number and object guid, and returns the new identity or null. Every read goes through a
 * shared Select that builds a "select top N" query from a condition and an order clause, lets the
 * caller add parameters, and maps each row with a factory that looks up column ordinals once per
 * reader. A purge first checks rev_event_assgnmt and deletes the record only when no event
 * assignment refers to it.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.SqlServer
{
    internal class DistributionRecordDaoImpl : IDistributionRecordDao
    {
        public ulong? InsertRecord(IScopedConnection connection, ulong typeid, Guid objGuid, ulong revisionId, ulong ordinalNo, string json)
        {
            return ScopedCommand.Process<ulong?>(connection, cmd =>
                {
                    // The insert-select adds a row only when no existing row has this ordinal and
                    // guid pair; TABLOCKX takes an exclusive table lock for the check, so two
                    // concurrent inserts of the same pair cannot both pass it. @@ROWCOUNT is 1
                    // only when the row was inserted, so @distRecordId gets the new identity and
                    // otherwise stays null.
                    cmd.CommandText =
                        @"
                            insert into rev_distr_records ([o_revseqno], [o_ordinalno], [o_objtypeid], [o_objguid], [o_body])
                                (select @revseqno, @ordinalno, @typeid, @objguid, @body
                                    where not exists (select null from [rev_distr_records] with (TABLOCKX) where [o_ordinalno] = @ordinalno and [o_objguid] = @objguid))
                            set @distRecordId = case when @@ROWCOUNT = 1 then SCOPE_IDENTITY() end;";
                        
                    var param = cmd.CreateParameter();
                    param.ParameterName = "@objguid";
                    param.DbType = DbType.Guid;
                    param.Direction = ParameterDirection.Input;
                    param.Value = objGuid;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@typeid";
                    param.Direction = ParameterDirection.Input;
                    // Unsigned ids are passed as decimal, the type the columns are read back as;
                    // decimal holds the whole ulong range, e.g. ulong.MaxValue, which a long could
                    // not. No DbType is set, so the provider infers it from the value.
                    param.Value = new decimal(typeid);
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@ordinalno";
                    param.Direction = ParameterDirection.Input;
                    param.Value = new decimal(ordinalNo);
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@revseqno";
                    param.Direction = ParameterDirection.Input;
                    param.Value = new decimal(revisionId);
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@body";
                    param.DbType = DbType.String;
                    param.Direction = ParameterDirection.Input;
                    param.Value = json;
                    cmd.Parameters.Add(param);

                    // The output parameter is the last one assigned to param, so the variable
                    // still refers to it after execution.
                    param = cmd.CreateParameter();
                    param.ParameterName = "@distRecordId";
                    param.DbType = DbType.Decimal;
                    param.Direction = ParameterDirection.Output;
                    cmd.Parameters.Add(param);

                    cmd.ExecuteNonQuery();

                    // DBNull means the insert was skipped because the ordinal and guid pair
                    // already existed, so null tells the caller that no record was created.
                    if (param.Value == DBNull.Value)
                        return null;

                    // The output value is a boxed decimal, so it must be unboxed as decimal before
                    // narrowing; a direct (ulong) cast on the object would throw
                    // InvalidCastException.
                    return (ulong)(decimal)param.Value;
                }
            );
        }

        /// <summary>
        /// The top 1 limit means SingleOrDefault sees at most one row, so this returns the matching
        /// entry or null.
        /// </summary>
        public DistributionRecordDaoEntry LoadEntryById(IScopedConnection connection, ulong id)
        {
            return Select(connection, 1, " where [o_distrrecid] = @entryid", cmd =>
                {
                    var param = cmd.CreateParameter();
                    param.ParameterName = "@entryid";
                    param.Direction = ParameterDirection.Input;
                    param.Value = new decimal(id);
                    cmd.Parameters.Add(param);
                }
            ).SingleOrDefault();
        }

        /// <summary>
        /// Orders by ordinal descending and takes the first row. With endOrdinalNo only strictly
        /// smaller ordinals count: for ordinals 3, 7 and 9 and endOrdinalNo 9 the row with ordinal
        /// 7 is returned. Returns null when nothing matches.
        /// </summary>
        public DistributionRecordDaoEntry FindLastEntryByGuid(IScopedConnection connection, Guid guid, ulong? endOrdinalNo = null)
        {
            string conditions = (endOrdinalNo != null) ? " where [o_objguid] = @guid and [o_ordinalno] < @endordinalno" : " where [o_objguid] = @guid";

            return Select(connection, 1, conditions, " order by [o_ordinalno] desc", cmd =>
            {
                var param = cmd.CreateParameter();
                param.ParameterName = "@guid";
                param.DbType = DbType.Guid;
                param.Direction = ParameterDirection.Input;
                param.Value = guid;
                cmd.Parameters.Add(param);
                // The parameter is added only when the condition string refers to it.
                if (endOrdinalNo != null)
                {
                    param = cmd.CreateParameter();
                    param.ParameterName = "@endordinalno";
                    param.Direction = ParameterDirection.Input;
                    param.Value = new decimal(endOrdinalNo.Value);
                    cmd.Parameters.Add(param);
                }
            }
            ).SingleOrDefault();
        }

        /// <summary>
        /// Returns up to maxCount entries of the object that no row in rev_curr_hierarchy or
        /// rev_distr_queue references; the union all inside not exists only asks whether either
        /// table has a match. The empty order string leaves out order by, so which rows come back
        /// when more than maxCount match is not fixed by the query. A maxCount of 0 gives "top 0"
        /// and an empty list.
        /// </summary>
        public List<DistributionRecordDaoEntry> FindNonCurrentEntriesByGuid(IScopedConnection connection, Guid guid, uint maxCount)
        {
            return Select(connection, maxCount, @" where [o_objguid] = @guid 
                             and not exists 
                                    (
                                    select null from rev_curr_hierarchy h where h.[o_distrrecid] = rev_distr_records.[o_distrrecid]
                                    union all
                                    select null from rev_distr_queue q where q.[o_distrrecid] = rev_distr_records.[o_distrrecid]
                                    )", "", cmd =>
            {
                var objGuidParam = cmd.CreateParameter();
                objGuidParam.ParameterName = "@guid";
                objGuidParam.DbType = DbType.Guid;
                objGuidParam.Direction = ParameterDirection.Input;
                objGuidParam.Value = guid;
                cmd.Parameters.Add(objGuidParam);
            }
            );
        }

        /// <summary>
        /// Finds the entry with the lowest ordinal across all objects; the query has no parameters,
        /// so the action adds none. Returns null on an empty table.
        /// </summary>
        public DistributionRecordDaoEntry FindOldestEntry(IScopedConnection connection)
        {
            return Select(connection, 1, "", " order by [o_ordinalno] asc", cmd =>
            {
            }
            ).SingleOrDefault();
        }

        private List<DistributionRecordDaoEntry> Select(IScopedConnection connection, uint maxRows, string condition, Action<DbCommand> addParams)
        {
            return Select(connection, maxRows, condition, " order by [o_ordinalno]", addParams);
        }

        /// <summary>
        /// The condition and order are pasted directly into the SQL, so each must start with a
        /// space, as every caller's strings do, and values must go in through parameters added by
        /// addParams. The results list is filled inside the callback and returned after it
        /// finishes.
        /// </summary>
        private List<DistributionRecordDaoEntry> Select(IScopedConnection connection, uint maxRows, string condition, string order, Action<DbCommand> addParams)
        {
            var results = new List<DistributionRecordDaoEntry>();

            ScopedCommand.Process(connection, cmd =>
            {
                // For example maxRows 1, condition " where [o_distrrecid] = @entryid" and the
                // default order give "select top 1 * from rev_distr_records where [o_distrrecid] =
                // @entryid order by [o_ordinalno];".
                cmd.CommandText = String.Format("select top {0} * from rev_distr_records{1}{2};", maxRows, condition, order);
                addParams(cmd);
                using (var r = cmd.ExecuteReader())
                {
                    // The factory is built once before the loop, so each column name is looked up
                    // once per query rather than once per row.
                    var factory = new DistributionRecordDaoEntryFactory(r);

                    while (r.Read())
                    {
                        results.Add(factory.ConstructFromCurrentRow(r));
                    }
                }
            }
            );

            return results;
        }

        /// <summary>
        /// Maps rows by column name rather than position, so the column order of "select *" does
        /// not matter.
        /// </summary>
        public class DistributionRecordDaoEntryFactory
        {
            protected int RevisionIdOrd { get; private set; }
            protected int EntryIdOrd { get; private set; }
            protected int OrdinalOrd { get; private set; }
            protected int GuidOrd { get; private set; }
            protected int BodyOrd { get; private set; }
            protected int TypeIdOrd { get; private set; }

            public DistributionRecordDaoEntryFactory(DbDataReader reader)
            {
                // Without rows the ordinals default to 0 without a lookup; they are never used,
                // because the read loop does not run.
                EntryIdOrd = reader.HasRows ? reader.GetOrdinal("o_distrrecid") : 0;
                RevisionIdOrd = reader.HasRows ? reader.GetOrdinal("o_revseqno") : 0;
                OrdinalOrd = reader.HasRows ? reader.GetOrdinal("o_ordinalno") : 0;
                GuidOrd = reader.HasRows ? reader.GetOrdinal("o_objguid") : 0;
                BodyOrd = reader.HasRows ? reader.GetOrdinal("o_body") : 0;
                TypeIdOrd = reader.HasRows ? reader.GetOrdinal("o_objtypeid") : 0;
            }

            public DistributionRecordDaoEntry ConstructFromCurrentRow(DbDataReader reader)
            {

                // Numeric columns are read as decimal and narrowed to ulong, matching how they are
                // written. Only the body is checked for DBNull.
                ulong id = (ulong)reader.GetDecimal(EntryIdOrd);
                ulong rev = (ulong)reader.GetDecimal(RevisionIdOrd);
                ulong ord = (ulong)reader.GetDecimal(OrdinalOrd);
                string body = reader.IsDBNull(BodyOrd) ? null : reader.GetString(BodyOrd);
                Guid guid = reader.GetGuid(GuidOrd);
                ulong typeid = (ulong)reader.GetDecimal(TypeIdOrd);

                return new DistributionRecordDaoEntry(id, guid, rev, ord, typeid, body);
            }
        }

        /// <summary>
        /// The reference check and the delete run as two separate commands on the same connection.
        /// </summary>
        public void PurgeEntryNotReferencedByEvents(IScopedConnection connection, ulong recordId)
        {
            var isReferenced = ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = "select null from rev_event_assgnmt a where a.[o_distrrecid] = @p;"; 

                var eventRecordParam = cmd.CreateParameter();
                eventRecordParam.ParameterName = "@p";
                eventRecordParam.Direction = ParameterDirection.Input;
                eventRecordParam.Value = new decimal(recordId);
                cmd.Parameters.Add(eventRecordParam);

                using (var reader = cmd.ExecuteReader())
                {
                    // Read returning true means at least one assignment row refers to the record;
                    // no column value is needed, hence "select null".
                    return reader.Read();
                }
            }
            );
            if (isReferenced)
            {
                return;
            }

            ScopedCommand.Process(connection, cmd =>
            {
                // Deleting an id that no longer exists affects no rows and raises no error.
                cmd.CommandText = "delete from rev_distr_records where [o_distrrecid] = @p;";

                var distrRecordParam = cmd.CreateParameter();
                distrRecordParam.ParameterName = "@p";
                distrRecordParam.Direction = ParameterDirection.Input;
                distrRecordParam.Value = new decimal(recordId);
                cmd.Parameters.Add(distrRecordParam);

                cmd.ExecuteNonQuery();
            }
            );
        }
    }
}
