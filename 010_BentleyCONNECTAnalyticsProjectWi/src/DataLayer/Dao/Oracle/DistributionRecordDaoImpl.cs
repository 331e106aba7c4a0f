/*
 * Reads and writes the Oracle rev_distr_records table, which holds an object's GUID, type id,
 * revision, ordinal number and JSON body. Inserts are conditional and skip a record whose ordinal
 * number and GUID already exist. Lookups work by id, by latest or oldest ordinal, and by records
 * that neither the current hierarchy nor the queue references. A record can also be purged when no
 * event assignment points at it. All reads go through the private Select, which wraps a WHERE
 * clause in a row-numbered subquery, lets the caller bind its parameters, and maps rows with the
 * nested factory. The factory resolves column ordinals once per reader.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.Oracle
{
    /// <summary>
    /// Holds only the Oracle schema helper; each method does its work through the IScopedConnection
    /// the caller passes in.
    /// </summary>
    internal class DistributionRecordDaoImpl : IDistributionRecordDao
    {
        private readonly ISchemaWisdom m_schemaWisdom =
            SchemaWisdomFactory.GetWisdom(Dto.DatabaseType.Oracle);


        /// <summary>
        /// Runs one PL/SQL block that inserts a record only if none exists with the same ordinal
        /// number and GUID. Returns the new o_distrrecid, or null when a matching row already
        /// exists, because the INSERT and its RETURNING are then skipped and :distRecordId stays
        /// NULL.
        /// </summary>
        public ulong? InsertRecord(IScopedConnection connection, ulong typeid, Guid objGuid, ulong revisionId,
            ulong ordinalNo, string json)
        {
            return connection.Process((cmd) =>
            {
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement(@"
                            DECLARE 
                              haveit CHAR(1);
                            BEGIN
                            SELECT CASE WHEN EXISTS (SELECT NULL FROM rev_distr_records where o_ordinalno = :ordinalno AND o_objguid = :objguid) 
                                   THEN 'Y' ELSE 'N' END INTO haveit FROM DUAL;
                            IF haveit = 'N' THEN
                                INSERT INTO rev_distr_records (o_distrrecid, o_revseqno, o_ordinalno, o_objtypeid, o_objguid, o_body)
                                       VALUES (rev_object_id_seq.NEXTVAL, :revseqno, :ordinalno, :typeid, :objguid, :body)
                                RETURNING o_distrrecid INTO :distRecordId;
                            END IF;
                            END;");

                // Called after the block text is set and before any parameter is added.
                m_schemaWisdom.FixParameterBinding(cmd);

                DbParameter objguid = cmd.CreateParameter();
                objguid.ParameterName = ":objguid";
                objguid.DbType = DbType.Binary;
                objguid.Direction = ParameterDirection.Input;
                objguid.Value = objGuid.ToByteArray();
                cmd.Parameters.Add(objguid);

                DbParameter typeidParam = cmd.CreateParameter();
                typeidParam.ParameterName = ":typeid";
                typeidParam.Direction = ParameterDirection.Input;
                typeidParam.Value = (decimal)typeid;
                cmd.Parameters.Add(typeidParam);

                DbParameter ordinalNoParam = cmd.CreateParameter();
                ordinalNoParam.ParameterName = ":ordinalno";
                ordinalNoParam.Direction = ParameterDirection.Input;
                ordinalNoParam.Value = (decimal)ordinalNo;
                cmd.Parameters.Add(ordinalNoParam);

                DbParameter revSeqNoParam = cmd.CreateParameter();
                revSeqNoParam.ParameterName = ":revseqno";
                revSeqNoParam.Direction = ParameterDirection.Input;
                revSeqNoParam.Value = (decimal)revisionId;
                cmd.Parameters.Add(revSeqNoParam);

                DbParameter body = cmd.CreateParameter();
                body.ParameterName = ":body";
                body.DbType = DbType.String;
                body.Direction = ParameterDirection.Input;
                body.Value = json;
                cmd.Parameters.Add(body);

                DbParameter distRecordId = cmd.CreateParameter();
                distRecordId.ParameterName = ":distRecordId";
                distRecordId.DbType = DbType.Decimal;
                distRecordId.Direction = ParameterDirection.Output;
                cmd.Parameters.Add(distRecordId);

                cmd.ExecuteNonQuery();
                // A NULL output means the duplicate branch ran; it is returned as null rather than
                // unboxed.
                return distRecordId.Value == DBNull.Value ? (ulong?)null : (ulong)(decimal)distRecordId.Value;
            });
        }

        /// <summary>
        /// Fetches at most one row by primary key; SingleOrDefault turns an empty result into null.
        /// </summary>
        public DistributionRecordDaoEntry LoadEntryById(IScopedConnection connection, ulong id)
        {
            return Select(connection, 1, " where o_distrrecid = :entryid",
                cmd =>
                {
                    DbParameter entryId = cmd.CreateParameter();
                    entryId.ParameterName = ":entryid";
                    entryId.Direction = ParameterDirection.Input;
                    entryId.Value = (decimal)id;
                    cmd.Parameters.Add(entryId);
                }).SingleOrDefault();
        }

        /// <summary>
        /// Returns the record for the GUID with the highest ordinal number, optionally only among
        /// ordinals strictly below endOrdinalNo. For example, with ordinals 3, 8 and 12 for the
        /// GUID, no limit gives 12 and a limit of 12 gives 8.
        /// </summary>
        public DistributionRecordDaoEntry FindLastEntryByGuid(IScopedConnection connection, Guid guid,
            ulong? endOrdinalNo = null)
        {
            string condition = endOrdinalNo == null
                ? " where o_objguid = :guid"
                : " where o_objguid = :guid and o_ordinalno < :endordinalno";
            return Select(connection, 1, condition, "order by o_ordinalno desc", cmd =>
            {
                DbParameter guidparam = cmd.CreateParameter();
                guidparam.ParameterName = ":guid";
                guidparam.DbType = DbType.Binary;
                guidparam.Direction = ParameterDirection.Input;
                guidparam.Value = guid.ToByteArray();
                cmd.Parameters.Add(guidparam);

                if (endOrdinalNo != null)
                {
                    // The same local variable is reused for the second parameter; the first has
                    // already been added to the command.
                    guidparam = cmd.CreateParameter();
                    guidparam.ParameterName = ":endordinalno";
                    guidparam.Direction = ParameterDirection.Input;
                    guidparam.Value = (decimal)endOrdinalNo.Value;
                    cmd.Parameters.Add(guidparam);
                }
            }).SingleOrDefault();
        }

        /// <summary>
        /// Lists up to maxCount records for the GUID that no rev_curr_hierarchy row and no
        /// rev_distr_queue entry references.
        /// </summary>
        public List<DistributionRecordDaoEntry> FindNonCurrentEntriesByGuid(IScopedConnection connection,
            Guid guid, uint maxCount)
        {
            return Select(connection, maxCount, @" where o_objguid = :guid 
                             and not exists 
                                    (
                                    select null from rev_curr_hierarchy h where h.o_distrrecid = rev_distr_records.o_distrrecid
                                    union all
                                    select null from rev_distr_queue q where q.o_distrrecid = rev_distr_records.o_distrrecid
                                    )", "", cmd =>
                                    {
                                        DbParameter guidparam = cmd.CreateParameter();
                                        guidparam.ParameterName = ":guid";
                                        guidparam.DbType = DbType.Binary;
                                        guidparam.Direction = ParameterDirection.Input;
                                        guidparam.Value = guid.ToByteArray();
                                        cmd.Parameters.Add(guidparam);
                                    });

        }

        /// <summary>
        /// Returns the record with the smallest ordinal number across the whole table, or null when
        /// the table is empty.
        /// </summary>
        public DistributionRecordDaoEntry FindOldestEntry(IScopedConnection connection)
        {
            return Select(connection, 1, "", "order by o_ordinalno asc", _ => { }).SingleOrDefault();
        }

        /// <summary>
        /// Overload that numbers rows in ascending o_ordinalno order.
        /// </summary>
        private List<DistributionRecordDaoEntry> Select(IScopedConnection connection, uint maxRows,
            string condition, Action<DbCommand> addParams)
        {
            return Select(connection, maxRows, condition, "order by o_ordinalno", addParams);
        }

        /// <summary>
        /// Builds SELECT * FROM (rows + row number) WHERE r_nr &lt;= maxRows. If order is empty,
        /// ROWNUM numbers the rows; otherwise ROW_NUMBER() OVER (order) does. The condition is
        /// spliced in as text, while its values are bound by addParams.
        /// </summary>
        private List<DistributionRecordDaoEntry> Select(IScopedConnection connection, uint maxRows,
            string condition, string order, Action<DbCommand> addParams)
        {
            List<DistributionRecordDaoEntry> results = new List<DistributionRecordDaoEntry>();

            connection.Process(cmd =>
            {
                var rownum = order == "" ? "ROWNUM r_nr" : $"ROW_NUMBER() OVER ({order}) r_nr";
                var oQuery = $"SELECT * FROM (SELECT rev_distr_records.*,{rownum} FROM rev_distr_records {condition}) t WHERE r_nr <= {maxRows}";

                cmd.CommandText = m_schemaWisdom.FinalProcessStatement(oQuery);
                // addParams runs after CommandText is set so that the parameters it adds match the
                // placeholders in the final text.
                addParams(cmd);

                using (var reader = cmd.ExecuteReader())
                {
                    // The factory is built before the first Read, using the reader's schema so it
                    // can look up column positions.
                    var f = new DistributionRecordDaoEntryFactory(reader);
                    while (reader.Read())
                    {
                        results.Add(f.ConstructFromCurrentRow(reader));
                    }
                }
            });
            return results;
        }

        /// <summary>
        /// Maps the current reader row to a DistributionRecordDaoEntry using column positions
        /// looked up once, not on every row.
        /// </summary>
        public class DistributionRecordDaoEntryFactory
        {
            #region Public methods

            public DistributionRecordDaoEntryFactory(DbDataReader reader)
            {
                // Optimization in case if we need to work with great number of entries.
                EntryIdOrd = reader.HasRows ? reader.GetOrdinal("o_distrrecid") : 0;
                RevisionIdOrd = reader.HasRows ? reader.GetOrdinal("o_revseqno") : 0;
                OrdinalOrd = reader.HasRows ? reader.GetOrdinal("o_ordinalno") : 0;
                GuidOrd = reader.HasRows ? reader.GetOrdinal("o_objguid") : 0;
                BodyOrd = reader.HasRows ? reader.GetOrdinal("o_body") : 0;
                TypeIdOrd = reader.HasRows ? reader.GetOrdinal("o_objtypeid") : 0;


            }

            public DistributionRecordDaoEntry ConstructFromCurrentRow(DbDataReader reader)
            {
                ulong entryIdOrd = (ulong)(decimal)reader.GetDecimal(EntryIdOrd);
                ulong revisionId = (ulong)(decimal)reader.GetDecimal(RevisionIdOrd);
                ulong ordinalNo = (ulong)(decimal)reader.GetDecimal(OrdinalOrd);
                // A NULL o_body becomes a null string; every other column is read without a NULL
                // check.
                string body = reader.IsDBNull(BodyOrd) ? null : reader.GetString(BodyOrd);
                // The raw bytes are turned back into a Guid with the same layout Guid.ToByteArray
                // wrote.
                Guid guid = new Guid((byte[])reader.GetValue(GuidOrd));
                ulong typeid = (ulong)(decimal)reader.GetDecimal(TypeIdOrd);

                var entry = new DistributionRecordDaoEntry(entryIdOrd, guid, revisionId, ordinalNo, typeid, body);

                return entry;
            }
            #endregion

            #region Protected properties
            /// <summary>
            /// The ordinals are set only by the constructor; derived classes can read them.
            /// </summary>
            protected int RevisionIdOrd
            {
                get;
                private set;
            }

            protected int EntryIdOrd
            {
                get;
                private set;
            }

            protected int OrdinalOrd
            {
                get;
                private set;
            }

            protected int GuidOrd
            {
                get;
                private set;
            }
            protected int BodyOrd
            {
                get;
                private set;
            }

            protected int TypeIdOrd
            {
                get;
                private set;
            }
            #endregion
        }

        /// <summary>
        /// Deletes a record only if no rev_event_assgnmt row refers to it. The check and the delete
        /// are two separate commands on the same connection.
        /// </summary>
        public void PurgeEntryNotReferencedByEvents(IScopedConnection connection, ulong recordId)
        {
            var isReferenced = connection.Process(cmd =>
            {
                cmd.CommandText = @"SELECT NULL FROM rev_event_assgnmt a WHERE a.o_distrrecid = :p";

                DbParameter idParam = cmd.CreateParameter();
                idParam.ParameterName = ":p";
                idParam.Direction = ParameterDirection.Input;
                idParam.Value = (decimal)recordId;
                cmd.Parameters.Add(idParam);

                using (DbDataReader reader = cmd.ExecuteReader())
                {
                    // Read returns true as soon as one referencing row exists; that alone marks
                    // the record as referenced.
                    return reader.Read();
                }
            });

            if (isReferenced)
            {
                return;
            }

            // Runs only for unreferenced records; if the id no longer exists, the DELETE affects
            // zero rows.
            connection.Process(cmd =>
            {
                cmd.CommandText = @"DELETE FROM rev_distr_records WHERE o_distrrecid = :p";

                DbParameter idParam = cmd.CreateParameter();
                idParam.ParameterName = ":p";
                idParam.Direction = ParameterDirection.Input;
                idParam.Value = (decimal)recordId;
                cmd.Parameters.Add(idParam);

                cmd.ExecuteNonQuery();
            });
        }

    }
}
