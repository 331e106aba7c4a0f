/*
 * Keeps a work queue in the Oracle table rev_gc_queue, where each entry pairs an object GUID with
 * a distribution record id and carries a "locked until" UTC timestamp. EnqueueTask reuses a
 * matching entry that is not locked, or inserts a new one that can be claimed at once.
 * PullTopEntry claims the unlocked entry with the lowest id by pushing its lock two minutes ahead,
 * so an entry that is not passed to DeleteEntry comes back to PullTopEntry once that lock runs
 * out. Every statement runs through ScopedCommand.Process on the caller's connection. GUIDs are
 * stored as the raw bytes from Guid.ToByteArray and rebuilt with new Guid(byte[]).
 */
using System;
using System.Data.Common;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.Oracle
{
    class GarbageCollectorQueueDaoImpl : IGarbageCollectorQueueDao
    {
        /// <summary>
        /// Oracle schema helper, used here only by PullTopEntry to finish the PL/SQL block and to
        /// add the result cursor parameter.
        /// </summary>
        private readonly ISchemaWisdom m_schemaWisdom = SchemaWisdomFactory.GetWisdom(DatabaseType.Oracle);
        /// <summary>
        /// Counts every queue row, locked or not, and returns 0 if the reader yields no row.
        /// </summary>
        public ulong GetEntryCount(IScopedConnection connection)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = "SELECT COUNT(*) FROM rev_gc_queue";

                using (DbDataReader reader = cmd.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        // COUNT(*) is read with GetInt32 and widened to ulong.
                        return (ulong)reader.GetInt32(0);
                    }
                }

                return 0u;
            });
        }

        /// <summary>
        /// Returns the id of a queue entry for this GUID and record, reusing an existing one when
        /// possible. Only an entry whose lock has expired is reused. If the matching entry is
        /// currently claimed by PullTopEntry, a second entry is inserted, so the object is queued
        /// again behind the one in progress.
        /// </summary>
        public ulong EnqueueTask(IScopedConnection connection, Guid objGuid, ulong distRecordId)
        {
            ulong? res = ScopedCommand.Process<ulong?>(connection, cmd =>
            {
                // ROWNUM <= 1 stops at the first match, and the lock test skips entries that
                // PullTopEntry has claimed within the last two minutes.
                string qry =
        @"SELECT o_entryid
                                FROM rev_gc_queue
                                WHERE ROWNUM <= 1
                                AND o_objguid = :objguid
                                AND o_distrrecid = :recid
                                AND o_lockeduntil <= SYS_EXTRACT_UTC(SYSTIMESTAMP)";
                cmd.CommandText = qry;

                var param = cmd.CreateParameter();
                param.ParameterName = ":objguid";
                param.DbType = System.Data.DbType.Binary;
                param.Direction = System.Data.ParameterDirection.Input;
                // This byte layout must match the new Guid(byte[]) call in PullTopEntry, or pulled
                // entries would carry a different GUID.
                param.Value = objGuid.ToByteArray();
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":recid";
                param.Direction = System.Data.ParameterDirection.Input;
                // The ulong is bound as decimal, which holds the full ulong range, for the numeric
                // column.
                param.Value = (decimal)distRecordId;
                cmd.Parameters.Add(param);

                using (var reader = cmd.ExecuteReader())
                {
                    if (!reader.Read())
                    {
                        return null;
                    }

                    int entryIdPos = reader.GetOrdinal("o_entryid");

                    ulong entryId = (ulong)reader.GetDecimal(entryIdPos);

                    return (ulong?)entryId;
                }
            });

            // A reusable entry was found, so nothing is inserted.
            if (res != null)
            {
                return res.Value;
            }

            return ScopedCommand.Process(connection, cmd =>
            {
                // The id comes from rev_object_id_seq and is handed back through RETURNING into
                // the output parameter. The lock time is set to now, so the row can be reused and
                // pulled immediately.
                cmd.CommandText =
        @"
                            INSERT INTO rev_gc_queue (o_entryid, o_objguid, o_distrrecid, o_lockeduntil)
                                VALUES (rev_object_id_seq.NEXTVAL, :objguid, :recid, SYS_EXTRACT_UTC(SYSTIMESTAMP))
                                RETURNING o_entryid INTO :idParam";

                var param = cmd.CreateParameter();
                param.ParameterName = ":objguid";
                param.DbType = System.Data.DbType.Binary;
                param.Direction = System.Data.ParameterDirection.Input;
                param.Value = objGuid.ToByteArray();
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":recid";
                param.Direction = System.Data.ParameterDirection.Input;
                param.Value = (decimal)distRecordId;
                cmd.Parameters.Add(param);

                var idParam = cmd.CreateParameter();
                idParam.ParameterName = ":idParam";
                idParam.DbType = System.Data.DbType.Decimal;
                idParam.Direction = System.Data.ParameterDirection.Output;
                cmd.Parameters.Add(idParam);

                cmd.ExecuteNonQuery();
                // The boxed output must be unboxed as decimal before it is converted to ulong,
                // because unboxing to any other type throws InvalidCastException.
                return (ulong)(decimal)idParam.Value;
            });
        }

        /// <summary>
        /// Claims the next entry, or returns null when none is free. The PL/SQL picks the row with
        /// the smallest o_entryid whose lock has expired and locks it FOR UPDATE. It then sets its
        /// lock to now plus two minutes and opens :ret_cursor on that row. For example, with entry
        /// 5 locked into the future and entries 7 and 9 free, entry 7 is returned and stays hidden
        /// from other pulls for two minutes. When no row qualifies, NO_DATA_FOUND opens a cursor
        /// with the same columns and no rows (WHERE 1 = 2), so the reader finds nothing and the
        /// method returns null.
        /// </summary>
        public GarbageCollectorQueueDaoEntry PullTopEntry(IScopedConnection connection)
        {
            GarbageCollectorQueueDaoEntry result = ScopedCommand.Process(connection, cmd =>
            {
                var qry =
        @"
                            DECLARE
                                topEntry ROWID;
                            BEGIN
                                SELECT q.ROWID INTO topEntry 
                                    FROM rev_gc_queue q
                                    WHERE q.ROWID = 
                                            (
                                            SELECT t.r_id 
                                                FROM (
                                                     SELECT ROWID r_id,ROW_NUMBER() OVER (ORDER BY o_entryid) r_nr 
                                                        FROM rev_gc_queue WHERE o_lockeduntil <= SYS_EXTRACT_UTC(SYSTIMESTAMP)
                                                     ) t
                                            WHERE t.r_nr = 1
                                            )
                                    FOR UPDATE OF q.o_lockeduntil;
                                UPDATE rev_gc_queue
                                    SET o_lockeduntil = SYS_EXTRACT_UTC(SYSTIMESTAMP + INTERVAL '2' MINUTE)
                                    WHERE ROWID = topEntry;
                                OPEN :ret_cursor FOR SELECT o_entryid, o_objguid, o_distrrecid
                                    FROM rev_gc_queue
                                    WHERE ROWID = topEntry;
                            EXCEPTION WHEN NO_DATA_FOUND THEN
                                OPEN :ret_cursor FOR SELECT o_entryid, o_objguid, o_distrrecid
                                    FROM rev_gc_queue
                                    WHERE 1 = 2;
                            END;";

                cmd.CommandText = m_schemaWisdom.FinalProcessStatement(qry);
                m_schemaWisdom.AddCursorParam(cmd);

                using (var reader = cmd.ExecuteReader())
                {
                    if (!reader.Read())
                    {
                        return null;
                    }

                    int entryIdPos = reader.GetOrdinal("o_entryid");
                    int objGuidPos = reader.GetOrdinal("o_objguid");
                    int distRecIdPos = reader.GetOrdinal("o_distrrecid");

                    ulong entryId = (ulong)reader.GetDecimal(entryIdPos);
                    // The raw bytes written by EnqueueTask are turned back into a Guid.
                    Guid guid = new Guid((byte[])reader.GetValue(objGuidPos));
                    ulong distRecId = (ulong)reader.GetDecimal(distRecIdPos);

                    return new GarbageCollectorQueueDaoEntry(entryId, guid, distRecId);
                }
            });

            return result;
        }

        /// <summary>
        /// Deletes the entry by id whether or not it is locked. An id that is not present deletes
        /// nothing.
        /// </summary>
        public void DeleteEntry(IScopedConnection connection, ulong queueEntryId)
        {
            ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = "DELETE FROM rev_gc_queue WHERE o_entryid = :entryid";
                var param = cmd.CreateParameter();
                param.ParameterName = ":entryid";
                param.Direction = System.Data.ParameterDirection.Input;
                param.Value = (decimal)queueEntryId;
                cmd.Parameters.Add(param);

                cmd.ExecuteNonQuery();
            });
        }
    }
}
