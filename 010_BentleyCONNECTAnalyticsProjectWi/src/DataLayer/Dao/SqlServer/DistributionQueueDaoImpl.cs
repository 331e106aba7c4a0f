/*
 * Stores and retrieves tasks in a SQL Server distribution queue table, which consumers read in
 * order of ordinal number and then entry id. Tasks enter in one of two ways. A direct insert
 * returns the new identity value. A per-table capture stored procedure, named by the schema wisdom
 * object, reports an entry id or none. Consumers read the head with GetTopEntry or a batch with
 * PeekEntries, both under update locks, and remove handled tasks by entry id with DeleteEntry.
 * Numeric identifiers travel as decimals converted to and from ulong, and enum values travel as
 * their database strings.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.SqlServer
{
    internal class DistributionQueueDaoImpl : IDistributionQueueDao
    {
        /// <summary>
        /// Resolved once for SQL Server in the constructor and used only to look up the capture
        /// enqueue procedure name for a hooked table.
        /// </summary>
        private readonly ISchemaWisdom m_schemaWisdom;

        public DistributionQueueDaoImpl()
        {
            m_schemaWisdom = SchemaWisdomFactory.GetWisdom(Dto.DatabaseType.SqlServer);
        }

        /// <summary>
        /// Inserts one task row and returns the identity value the server assigned to it.
        /// </summary>
        public ulong EnqueueTask(IScopedConnection connection, DistributionQueueTaskType distributionQueueTaskType, ulong distrRecordId, 
                                RevisionRecordOrigin eventOrigin, ulong revision, UtcDateTime timestampUtc, ulong ordinalNo, 
                                ulong? subscription, ulong srcRecordId)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                // SCOPE_IDENTITY returns the identity generated by this insert within the same
                // scope, so identities created by triggers or other sessions are not picked up; it
                // is copied into the output parameter @idParam.
                cmd.CommandText = @"
                            insert into rev_distr_queue ([o_processtype], [o_distrrecid], [o_revoper], [o_revseqno], [o_revtime], [o_ordinalno], [o_subscrid], [o_sourcerecord])
                                values (@processtype, @distrrecid, @revoper, @revseqno, @revtime, @ordinalno, @subscrid, @srcrecid);
                            set @idParam = SCOPE_IDENTITY();";

                var param = cmd.CreateParameter();
                param.ParameterName = "@processtype";
                param.DbType = DbType.String;
                param.Direction = ParameterDirection.Input;
                param.Value = distributionQueueTaskType.ToDbString();
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@distrrecid";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)distrRecordId;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@revoper";
                param.DbType = DbType.String;
                param.Direction = ParameterDirection.Input;
                param.Value = eventOrigin.ToDbString();
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@revseqno";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)revision;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@revtime";
                param.DbType = DbType.DateTime2;
                param.Direction = ParameterDirection.Input;
                param.Value = timestampUtc.Value;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@ordinalno";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)ordinalNo;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@subscrid";
                param.DbType = DbType.Decimal;
                param.Direction = ParameterDirection.Input;
                // A null subscription is stored as DBNull; the object cast is needed because the
                // conditional's two branches, decimal and DBNull, otherwise have no common type.
                param.Value = subscription != null ? (decimal) subscription.Value : (object) DBNull.Value;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@srcrecid";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) srcRecordId;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@idParam";
                param.DbType = DbType.Decimal;
                param.Direction = ParameterDirection.Output;
                cmd.Parameters.Add(param);

                cmd.ExecuteNonQuery();
                // The output parameter is filled only once ExecuteNonQuery has run; its boxed
                // decimal is unboxed and then converted to ulong.
                var rowid = (decimal)param.Value;
                return (ulong)rowid;
            });
        }

        /// <summary>
        /// Returns the number of rows in the queue; count(*) yields an int, hence GetInt32, and the
        /// zero fallback applies only if the reader returns no row.
        /// </summary>
        public ulong GetEntryCount(IScopedConnection connection)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = "select count(*) from rev_distr_queue;";
                using (var reader = cmd.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        return (ulong) reader.GetInt32(0);
                    }
                }
                return 0UL;
            });
        }

        /// <summary>
        /// Passes a captured change, with its json body, to the stored procedure for the given
        /// hooked table. It returns the queue entry id the procedure reports, or null when the
        /// procedure reports none.
        /// </summary>
        public ulong? EnqueueTriggerCaptureRecord(IScopedConnection connection, ulong typeid, Guid objGuid, ulong revisionId,
                                                  UtcDateTime timestampUtc, ulong ordinalNo, string json,
                                                  DistributionQueueTaskType distributionQueueTaskType, RevisionRecordOrigin eventOrigin,
                                                  HookedTable table, ulong recordRowId)
        {
            return ScopedCommand.Process<ulong?>(connection, cmd =>
            {
                // The procedure name is derived from the table name, so each hooked table has its
                // own enqueue procedure; CommandType.StoredProcedure makes the command text that
                // name rather than SQL.
                cmd.CommandText = m_schemaWisdom.GetCaptureEnqueueProcedureName(table.Name);
                cmd.CommandType = CommandType.StoredProcedure;
                var param = cmd.CreateParameter();
                param.ParameterName = "@objguid";
                param.DbType = DbType.Guid;
                param.Direction = ParameterDirection.Input;
                param.Value = objGuid;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@typeid";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)typeid;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@ordinalno";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)ordinalNo;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@revseqno";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)revisionId;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@revtime";
                param.DbType = DbType.DateTime2;
                param.Direction = ParameterDirection.Input;
                param.Value = timestampUtc.Value;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@body";
                param.DbType = DbType.String;
                param.Direction = ParameterDirection.Input;
                param.Value = json;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@processtype";
                param.DbType = DbType.String;
                param.Direction = ParameterDirection.Input;
                param.Value = distributionQueueTaskType.ToDbString();
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@revoper";
                param.DbType = DbType.String;
                param.Direction = ParameterDirection.Input;
                param.Value = eventOrigin.ToDbString();
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@revtablerow";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)recordRowId;
                cmd.Parameters.Add(param);

                // The output parameter is marked nullable because it can come back as DBNull,
                // which this method maps to a null return instead of an id.
                var outparam = cmd.CreateParameter();
                outparam.ParameterName = "@queueentryid";
                outparam.DbType = DbType.Decimal;
                outparam.IsNullable = true;
                outparam.Direction = ParameterDirection.Output;
                cmd.Parameters.Add(outparam);

                cmd.ExecuteNonQuery();
                if (outparam.Value == DBNull.Value)
                {
                    return null;
                }
                return (ulong)(decimal)outparam.Value;
            });
        }

        /// <summary>
        /// Returns the next task in queue order, or null when the queue, or the part of it at or
        /// below maxSafeOrdinalNo, is empty.
        /// </summary>
        public DistributionQueueDaoEntry GetTopEntry(IScopedConnection connection, ulong? maxSafeOrdinalNo)
        {
            var op = ScopedCommand.Process(connection, cmd =>
            {
                // The filter and its parameter are added together, and only when maxSafeOrdinalNo
                // has a value; the bound is inclusive. Example: with rows (ordinal 5, id 9),
                // (ordinal 5, id 7) and (ordinal 8, id 3), no bound gives id 7, a bound of 8 still
                // gives id 7, and a bound of 4 gives null.
                var maxOrdinalclause = maxSafeOrdinalNo.HasValue ? "where [o_ordinalno] <= @maxsafeordinal" : "";
                // updlock keeps an update lock on the selected row until the enclosing transaction
                // ends, so another caller taking updlock on that row waits instead of reading it
                // at the same time; ordering by entry id breaks ties between equal ordinals.
                var query = string.Format(@"
                            select top 1 [o_entryid], [o_revseqno], [o_revtime], [o_ordinalno], [o_distrrecid], [o_processtype], [o_revoper], [o_subscrid], [o_sourcerecord]
                            from rev_distr_queue WITH (updlock)
                            {0}
                            order by [o_ordinalno] asc, [o_entryid] asc", maxOrdinalclause);
                cmd.CommandText = query;
                if (maxSafeOrdinalNo.HasValue)
                {
                    var param = cmd.CreateParameter();
                    param.ParameterName = "@maxsafeordinal";
                    param.DbType = DbType.Decimal;
                    param.Direction = ParameterDirection.Input;
                    param.Value = (decimal)maxSafeOrdinalNo.Value;
                    cmd.Parameters.Add(param);
                }

                using (var reader = cmd.ExecuteReader())
                {
                    if (!reader.Read())
                    {
                        return null;
                    }
                    // Columns are located by name, so the order of the select list does not matter
                    // here; PeekEntries selects them in a different order and reads them the same
                    // way.
                    var entryIdOrd = reader.GetOrdinal("o_entryid");
                    var revSeqNoOrd = reader.GetOrdinal("o_revseqno");
                    var ordinalOrd = reader.GetOrdinal("o_ordinalno");
                    var distrIdOrd = reader.GetOrdinal("o_distrrecid");
                    var procTypeOrd = reader.GetOrdinal("o_processtype");
                    var eventOriginOrd = reader.GetOrdinal("o_revoper");
                    var utcTimeOrd = reader.GetOrdinal("o_revtime");
                    var subscOrd = reader.GetOrdinal("o_subscrid");
                    var sourceRecordOrd = reader.GetOrdinal("o_sourcerecord");

                    var queueEntryId = (ulong) reader.GetDecimal(entryIdOrd);
                    var revSeqNo = (ulong) reader.GetDecimal(revSeqNoOrd);
                    var ordinalNo = (ulong) reader.GetDecimal(ordinalOrd);
                    var distributionRecordId = (ulong) reader.GetDecimal(distrIdOrd);
                    var processType = reader.GetProcessingType(procTypeOrd);
                    var eventOrigin = reader.GetEventOrigin(eventOriginOrd);
                    var eventTime = reader.GetUtcTime(utcTimeOrd);
                    // A null subscription column comes back as a null ulong?, mirroring the DBNull
                    // that EnqueueTask writes for a missing subscription.
                    var subscription = !reader.IsDBNull(subscOrd) ? (ulong?) reader.GetDecimal(subscOrd) : null;
                    var sourceRecord = (ulong) reader.GetDecimal(sourceRecordOrd);
                    var queueEntry = new DistributionQueueDaoEntry(queueEntryId, processType, distributionRecordId, eventOrigin,
                        revSeqNo, eventTime, ordinalNo, subscription, sourceRecord);
                    return queueEntry;
                }
            });
            return op ?? null;
        }

        /// <summary>
        /// Removes the task with the given entry id; an id with no matching row deletes nothing and
        /// raises no error.
        /// </summary>
        public void DeleteEntry(IScopedConnection connection, ulong queueEntryId)
        {
            ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = "delete from rev_distr_queue where [o_entryid] = @entryid";

                var param = cmd.CreateParameter();
                param.ParameterName = "@entryid";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)queueEntryId;
                cmd.Parameters.Add(param);
                
                cmd.ExecuteNonQuery();
            });
        }

        /// <summary>
        /// Returns up to maxCount tasks from the head of the queue in the same order as
        /// GetTopEntry, without removing them; an empty queue or a maxCount of zero gives an empty
        /// list, never null.
        /// </summary>
        public List<DistributionQueueDaoEntry> PeekEntries(IScopedConnection connection, uint maxCount)
        {
            var op = ScopedCommand.Process(connection, cmd =>
            {
                // maxCount is formatted straight into TOP, and as a uint it can only produce
                // digits. Unlike GetTopEntry, no ordinal bound applies here, and updlock holds
                // every returned row until the enclosing transaction ends.
                var query = string.Format(@"
                            select top {0} [o_entryid], [o_revseqno], [o_ordinalno], [o_distrrecid], [o_processtype], [o_revoper], [o_revtime], [o_subscrid], [o_sourcerecord]
                            from rev_distr_queue WITH (updlock)
                            order by [o_ordinalno] asc, [o_entryid] asc", maxCount);
                cmd.CommandText = query;
                var entries = new List<DistributionQueueDaoEntry>();
                using (var reader = cmd.ExecuteReader())
                {
                    // When the result is empty, HasRows skips the ordinal lookups and the read
                    // loop, so the empty list is returned as is.
                    if (reader.HasRows)
                    {
                        var entryIdOrd = reader.GetOrdinal("o_entryid");
                        var revSeqNoOrd = reader.GetOrdinal("o_revseqno");
                        var ordinalOrd = reader.GetOrdinal("o_ordinalno");
                        var distrIdOrd = reader.GetOrdinal("o_distrrecid");
                        var procTypeOrd = reader.GetOrdinal("o_processtype");
                        var eventOriginOrd = reader.GetOrdinal("o_revoper");
                        var utcTimeOrd = reader.GetOrdinal("o_revtime");
                        var subscOrd = reader.GetOrdinal("o_subscrid");
                        var sourceRecordOrd = reader.GetOrdinal("o_sourcerecord");
                        while (reader.Read())
                        {
                            var queueEntryId = (ulong) reader.GetDecimal(entryIdOrd);
                            var revSeqNo = (ulong) reader.GetDecimal(revSeqNoOrd);
                            var ordinalNo = (ulong) reader.GetDecimal(ordinalOrd);
                            var distributionRecordId = (ulong) reader.GetDecimal(distrIdOrd);
                            var processType = reader.GetProcessingType(procTypeOrd);
                            var eventOrigin = reader.GetEventOrigin(eventOriginOrd);
                            var eventTime = reader.GetUtcTime(utcTimeOrd);
                            var subscription = !reader.IsDBNull(subscOrd) ? (ulong?) reader.GetDecimal(subscOrd) : null;
                            var sourceRecord = (ulong) reader.GetDecimal(sourceRecordOrd);
                            entries.Add(new DistributionQueueDaoEntry(queueEntryId, processType, distributionRecordId, eventOrigin,
                                revSeqNo, eventTime, ordinalNo, subscription, sourceRecord));
                        }
                    }
                }
                return entries;
            });
            return op;
        }
    }
}
