/*
 * Reads and writes the Oracle rev_distr_queue table. Entries are added either by a direct INSERT
 * or through a stored procedure chosen per hooked table. The table can be counted, read from its
 * head or its first N entries, and have entries deleted by id. Every method runs its SQL inside
 * the caller's IScopedConnection.Process, which supplies a command and hands back whatever the
 * lambda returns. The only state is the Oracle schema helper, which supplies procedure names and
 * post-processes statement text. Unsigned ids cross the provider boundary as decimal in both
 * directions; GetTopEntry and PeekEntries share one ordering: lowest o_ordinalno first, ties
 * broken by lowest o_entryid.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.Oracle
{
    /// <summary>
    /// Stateless apart from the schema helper, so one instance can serve any number of connections;
    /// each call's work is bounded by the connection scope the caller passes in.
    /// </summary>
    internal class DistributionQueueDaoImpl : IDistributionQueueDao
    {
        /// <summary>
        /// Oracle-specific helper that supplies the capture procedure name for a table and final
        /// processing of query text.
        /// </summary>
        private readonly ISchemaWisdom m_schemaWisdom;

        public DistributionQueueDaoImpl()
        {
            m_schemaWisdom = SchemaWisdomFactory.GetWisdom(Dto.DatabaseType.Oracle);
        }

        /// <summary>
        /// Inserts one queue row and returns its new o_entryid, which is drawn from
        /// rev_object_id_seq inside the statement and passed back through the RETURNING output
        /// parameter.
        /// </summary>
        public ulong EnqueueTask(IScopedConnection connection,
            DistributionQueueTaskType distributionQueueTaskType, ulong distrRecordId, RevisionRecordOrigin eventOrigin,
            ulong revision, UtcDateTime timestampUtc, ulong ordinalNo, ulong? subscription, ulong srcRecordId)
        {
            return connection.Process((cmd) =>
            {
                // RETURNING ... INTO writes the sequence value just used into :idParam, so the id
                // is known without a second query.
                cmd.CommandText = @"
                            INSERT INTO rev_distr_queue (o_entryid, o_processtype, o_distrrecid, o_revoper, o_revseqno, o_revtime, o_ordinalno, o_subscrid, o_sourcerecord)
                                    VALUES (rev_object_id_seq.NEXTVAL, :processtype, :distrrecid, :revoper, :revseqno, :revtime, :ordinalno, :subscrid, :srcrecid)
                            RETURNING o_entryid INTO :idParam";

                DbParameter processingType = cmd.CreateParameter();
                processingType.ParameterName = ":processtype";
                processingType.DbType = DbType.String;
                processingType.Direction = ParameterDirection.Input;
                processingType.Value = distributionQueueTaskType.ToDbString();
                cmd.Parameters.Add(processingType);

                DbParameter distrRecId = cmd.CreateParameter();
                distrRecId.ParameterName = ":distrrecid";
                distrRecId.Direction = ParameterDirection.Input;
                // ulong is converted to decimal because the numeric columns are bound as decimals;
                // decimal holds the full ulong range, so no value is lost.
                distrRecId.Value = (decimal)distrRecordId;
                cmd.Parameters.Add(distrRecId);

                DbParameter revisionRecordOrigin = cmd.CreateParameter();
                revisionRecordOrigin.ParameterName = ":revoper";
                revisionRecordOrigin.DbType = DbType.String;
                revisionRecordOrigin.Direction = ParameterDirection.Input;
                revisionRecordOrigin.Value = eventOrigin.ToDbString();
                cmd.Parameters.Add(revisionRecordOrigin);

                DbParameter revisionSeqNo = cmd.CreateParameter();
                revisionSeqNo.ParameterName = ":revseqno";
                revisionSeqNo.Direction = ParameterDirection.Input;
                revisionSeqNo.Value = (decimal)revision;
                cmd.Parameters.Add(revisionSeqNo);

                DbParameter revtime = cmd.CreateParameter();
                revtime.ParameterName = ":revtime";
                revtime.DbType = DbType.DateTime;
                revtime.Direction = ParameterDirection.Input;
                revtime.Value = timestampUtc.Value;
                cmd.Parameters.Add(revtime);

                DbParameter ordinalNoParam = cmd.CreateParameter();
                ordinalNoParam.ParameterName = ":ordinalno";
                ordinalNoParam.Direction = ParameterDirection.Input;
                ordinalNoParam.Value = (decimal)ordinalNo;
                cmd.Parameters.Add(ordinalNoParam);

                DbParameter subscrid = cmd.CreateParameter();
                subscrid.ParameterName = ":subscrid";
                subscrid.DbType = DbType.Decimal;
                subscrid.Direction = ParameterDirection.Input;
                // A missing subscription becomes DBNull so the column stores SQL NULL; GetTopEntry
                // and PeekEntries map that NULL back to a null ulong?.
                subscrid.Value = subscription == null ? (object)DBNull.Value : (decimal)subscription.Value;
                cmd.Parameters.Add(subscrid);

                DbParameter srcrecid = cmd.CreateParameter();
                srcrecid.ParameterName = ":srcrecid";
                srcrecid.Direction = ParameterDirection.Input;
                srcrecid.Value = (decimal)srcRecordId;
                cmd.Parameters.Add(srcrecid);

                DbParameter idParam = cmd.CreateParameter();
                idParam.ParameterName = ":idParam";
                idParam.DbType = DbType.Decimal;
                // Output-only parameter; it has no value until ExecuteNonQuery has run.
                idParam.Direction = ParameterDirection.Output;
                cmd.Parameters.Add(idParam);

                cmd.ExecuteNonQuery();
                // The boxed output is unboxed as decimal and then narrowed to ulong; unboxing
                // throws InvalidCastException if the provider returns any other boxed type.
                ulong queueEntryId = (ulong)(decimal)idParam.Value;

                return queueEntryId;
            });
        }

        /// <summary>
        /// Returns the total number of queue rows. The count is read as a 32-bit integer and then
        /// widened.
        /// </summary>
        public ulong GetEntryCount(IScopedConnection connection)
        {
            return connection.Process(cmd =>
            {
                cmd.CommandText = @"select count(*) from rev_distr_queue";
                using (var reader = cmd.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        return (ulong) reader.GetInt32(0);
                    }
                }

                // Reached only when the reader yields no row; the count then defaults to 0.
                return 0ul;
            });
        }

        /// <summary>
        /// Enqueues through a stored procedure whose name the schema helper derives from the hooked
        /// table's name. Returns the new queue entry id, or null when the procedure leaves its
        /// queueentryid output as NULL.
        /// </summary>
        public ulong? EnqueueTriggerCaptureRecord(IScopedConnection connection, ulong typeid, Guid objGuid,
            ulong revisionId, UtcDateTime timestampUtc, ulong ordinalNo, string json,
            DistributionQueueTaskType distributionQueueTaskType, RevisionRecordOrigin eventOrigin,
            HookedTable table, ulong recordRowId)
        {
            return connection.Process(cmd =>
            {
                cmd.CommandText = m_schemaWisdom.GetCaptureEnqueueProcedureName(table.Name);
                // With CommandType.StoredProcedure the parameters are bound by name to the
                // procedure's arguments, so these names carry no colon prefix, unlike the inline
                // SQL in the other methods.
                cmd.CommandType = CommandType.StoredProcedure;

                DbParameter objguid = cmd.CreateParameter();
                objguid.ParameterName = "objguid";
                objguid.DbType = DbType.Binary;
                objguid.Direction = ParameterDirection.Input;
                // Guid.ToByteArray uses .NET's byte layout; DistributionRecordDaoImpl reads
                // o_objguid back with new Guid(byte[]), which reverses the same layout.
                objguid.Value = objGuid.ToByteArray();
                cmd.Parameters.Add(objguid);

                DbParameter typeidParam = cmd.CreateParameter();
                typeidParam.ParameterName = "typeid";
                typeidParam.Direction = ParameterDirection.Input;
                typeidParam.Value = (decimal)typeid;
                cmd.Parameters.Add(typeidParam);

                DbParameter ordinalNoParam = cmd.CreateParameter();
                ordinalNoParam.ParameterName = "ordinalno";
                ordinalNoParam.Direction = ParameterDirection.Input;
                ordinalNoParam.Value = (decimal)ordinalNo;
                cmd.Parameters.Add(ordinalNoParam);

                DbParameter revSeqNoParam = cmd.CreateParameter();
                revSeqNoParam.ParameterName = "revseqno";
                revSeqNoParam.Direction = ParameterDirection.Input;
                revSeqNoParam.Value = (decimal)revisionId;
                cmd.Parameters.Add(revSeqNoParam);

                DbParameter revtime = cmd.CreateParameter();
                revtime.ParameterName = "revtime";
                revtime.DbType = DbType.DateTime;
                revtime.Direction = ParameterDirection.Input;
                revtime.Value = timestampUtc.Value;
                cmd.Parameters.Add(revtime);

                DbParameter body = cmd.CreateParameter();
                body.ParameterName = "body";
                body.DbType = DbType.String;
                body.Direction = ParameterDirection.Input;
                body.Value = json;
                cmd.Parameters.Add(body);

                DbParameter processingType = cmd.CreateParameter();
                processingType.ParameterName = "processtype";
                processingType.DbType = DbType.String;
                processingType.Direction = ParameterDirection.Input;
                processingType.Value = distributionQueueTaskType.ToDbString();
                cmd.Parameters.Add(processingType);

                DbParameter revisionRecordOrigin = cmd.CreateParameter();
                revisionRecordOrigin.ParameterName = "revoper";
                revisionRecordOrigin.DbType = DbType.String;
                revisionRecordOrigin.Direction = ParameterDirection.Input;
                revisionRecordOrigin.Value = eventOrigin.ToDbString();
                cmd.Parameters.Add(revisionRecordOrigin);

                DbParameter revtablerow = cmd.CreateParameter();
                revtablerow.ParameterName = "revtablerow";
                revtablerow.Direction = ParameterDirection.Input;
                revtablerow.Value = (decimal)recordRowId;
                cmd.Parameters.Add(revtablerow);

                DbParameter queueEntryId = cmd.CreateParameter();
                queueEntryId.ParameterName = "queueentryid";
                queueEntryId.DbType = DbType.Decimal;
                // Marked nullable because the procedure may set no entry id; that case is checked
                // after execution.
                queueEntryId.IsNullable = true;
                queueEntryId.Direction = ParameterDirection.Output;
                cmd.Parameters.Add(queueEntryId);

                cmd.ExecuteNonQuery();
                // A DBNull output maps to null instead of throwing on the decimal unbox.
                return queueEntryId.Value == DBNull.Value ? (ulong?) null : (ulong) (decimal) queueEntryId.Value;
            });
        }

        /// <summary>
        /// Returns the head entry: lowest o_ordinalno, then lowest o_entryid. If maxSafeOrdinalNo
        /// is given, only rows at or below it are eligible. Returns null if no row qualifies. For
        /// example, with rows (ordinal 5, id 12), (5, 9) and (7, 3), no limit returns id 9, a limit
        /// of 7 also returns id 9, and a limit of 4 returns null.
        /// </summary>
        public DistributionQueueDaoEntry GetTopEntry(IScopedConnection connection, ulong? maxSafeOrdinalNo)
        {
            DistributionQueueDaoEntry queueDaoEntry = connection.Process((cmd) =>
            {
                // The WHERE clause and the :maxsafeordinal parameter are both added only when a
                // limit is given, which keeps the SQL text and the parameter list consistent.
                var maxordClause = maxSafeOrdinalNo != null ? " WHERE o_ordinalno <= :maxsafeordinal" : "";

                // ROW_NUMBER over the queue ordering numbers every eligible row, and the outer
                // filter r_nr = 1 keeps exactly the first.
                var oQuery =
                    $@"
                            SELECT o_entryid, o_revseqno, o_revtime, o_ordinalno, o_distrrecid, o_processtype, o_revoper, o_subscrid, o_sourcerecord
                            FROM (SELECT r.*, ROW_NUMBER() OVER (ORDER BY o_ordinalno ASC, o_entryid ASC) r_nr FROM rev_distr_queue r{maxordClause}) t
                            WHERE t.r_nr = 1";

                cmd.CommandText = m_schemaWisdom.FinalProcessStatement(oQuery);

                if (maxSafeOrdinalNo != null)
                {
                    DbParameter maxSafeOrdinal = cmd.CreateParameter();
                    maxSafeOrdinal.ParameterName = ":maxsafeordinal";
                    maxSafeOrdinal.DbType = DbType.Decimal;
                    maxSafeOrdinal.Direction = ParameterDirection.Input;
                    maxSafeOrdinal.Value = (decimal)maxSafeOrdinalNo.Value;
                    cmd.Parameters.Add(maxSafeOrdinal);
                }

                using (var reader = cmd.ExecuteReader())
                {
                    // An empty or fully filtered queue yields no row, so the method returns null.
                    if (!reader.Read()) return null;

                    // Column ordinals are resolved by name, so the mapping does not depend on the
                    // SELECT column order.
                    var entryId = reader.GetOrdinal("o_entryid");
                    var revSeqno = reader.GetOrdinal("o_revseqno");
                    var ordinal = reader.GetOrdinal("o_ordinalno");
                    var distrRecId = reader.GetOrdinal("o_distrrecid");
                    var processType = reader.GetOrdinal("o_processtype");
                    var origin = reader.GetOrdinal("o_revoper");
                    var revTime = reader.GetOrdinal("o_revtime");
                    var subscId = reader.GetOrdinal("o_subscrid");
                    var srcRecId = reader.GetOrdinal("o_sourcerecord");

                    ulong queueid = (ulong)(decimal)reader.GetDecimal(entryId);
                    ulong revisionId = (ulong)(decimal)reader.GetDecimal(revSeqno);
                    ulong ordinalNo = (ulong)(decimal)reader.GetDecimal(ordinal);
                    ulong distrRecordId = (ulong)(decimal)reader.GetDecimal(distrRecId);
                    // Reader extension helpers turn the stored strings and the timestamp back into
                    // the enum and UtcDateTime types that EnqueueTask wrote.
                    DistributionQueueTaskType processingType = reader.GetProcessingType(processType);
                    RevisionRecordOrigin revisionOrigin = reader.GetEventOrigin(origin);
                    UtcDateTime timestampUtc = reader.GetUtcTime(revTime);
                    ulong? subscription = reader.IsDBNull(subscId) ? (ulong?) null : (ulong)(decimal)reader.GetDecimal(subscId);
                    ulong srcRecordId = (ulong)(decimal)reader.GetDecimal(srcRecId);

                    return new DistributionQueueDaoEntry(queueid, processingType, distrRecordId, revisionOrigin, revisionId, timestampUtc, ordinalNo, subscription, srcRecordId);
                }
            });
            return queueDaoEntry;
        }

        /// <summary>
        /// Removes one entry by o_entryid; if no row has that id, the DELETE affects zero rows and
        /// no error is raised.
        /// </summary>
        public void DeleteEntry(IScopedConnection connection, ulong queueEntryId)
        {
            connection.Process(cmd =>
            {
                cmd.CommandText = @"delete from rev_distr_queue where o_entryid = :entryid";
                var entryIdParam = cmd.CreateParameter();
                entryIdParam.ParameterName = ":entryid";
                entryIdParam.Direction = ParameterDirection.Input;
                entryIdParam.Value = (decimal)queueEntryId;
                cmd.Parameters.Add(entryIdParam);
                cmd.ExecuteNonQuery();
            });
        }

        /// <summary>
        /// Returns up to maxCount entries in the same order as GetTopEntry, without removing them.
        /// For example, maxCount 3 over five rows returns the first three by ordinal, then by entry
        /// id. A maxCount of 0 returns an empty list.
        /// </summary>
        public List<DistributionQueueDaoEntry> PeekEntries(IScopedConnection connection, uint maxCount)
        {
            return connection.Process(cmd =>
            {
                // maxCount is formatted directly into the SQL text rather than bound; as a uint it
                // can only render as digits.
                var oQuery =
                    $@"
                        SELECT o_entryid, o_revseqno, o_revtime, o_ordinalno, o_distrrecid, o_processtype, o_revoper, o_subscrid, o_sourcerecord
                        FROM (SELECT r.*,ROW_NUMBER() OVER (ORDER BY o_ordinalno ASC, o_entryid ASC) r_nr FROM rev_distr_queue r)
                        t WHERE r_nr <= {maxCount}";


                cmd.CommandText = m_schemaWisdom.FinalProcessStatement(oQuery);

                List<DistributionQueueDaoEntry> result = new List<DistributionQueueDaoEntry>();
                using (var reader = cmd.ExecuteReader())
                {
                    // The HasRows check means GetOrdinal is only called when there is at least one
                    // row to map; otherwise the list stays empty.
                    if (reader.HasRows)
                    {
                        var entryId = reader.GetOrdinal("o_entryid");
                        var revSeqno = reader.GetOrdinal("o_revseqno");
                        var ordinal = reader.GetOrdinal("o_ordinalno");
                        var distrRecId = reader.GetOrdinal("o_distrrecid");
                        var processType = reader.GetOrdinal("o_processtype");
                        var origin = reader.GetOrdinal("o_revoper");
                        var revTime = reader.GetOrdinal("o_revtime");
                        var subscId = reader.GetOrdinal("o_subscrid");
                        var srcRecId = reader.GetOrdinal("o_sourcerecord");

                        while (reader.Read())
                        {
                            ulong queueEntryId = (ulong) (decimal) reader.GetDecimal(entryId);
                            ulong revisionId = (ulong) (decimal) reader.GetDecimal(revSeqno);
                            ulong ordinalNo = (ulong) (decimal) reader.GetDecimal(ordinal);
                            ulong distrRecordId = (ulong) (decimal) reader.GetDecimal(distrRecId);
                            DistributionQueueTaskType processingType = reader.GetProcessingType(processType);
                            RevisionRecordOrigin revisionOrigin = reader.GetEventOrigin(origin);
                            UtcDateTime timestampUtc = reader.GetUtcTime(revTime);
                            ulong? subscription = reader.IsDBNull(subscId) 
                                ? (ulong?)null : (ulong)(decimal)reader.GetDecimal(subscId);
                            ulong srcRecordId = (ulong) (decimal) reader.GetDecimal(srcRecId);

                            result.Add(new DistributionQueueDaoEntry(queueEntryId, processingType, distrRecordId,
                                revisionOrigin, revisionId, timestampUtc, ordinalNo, subscription, srcRecordId));

                        }
                    }
                }

                // The list is built inside the lambda and returned through Process, after the
                // reader has already been disposed.
                return result;
            });
    } 
    }
}
