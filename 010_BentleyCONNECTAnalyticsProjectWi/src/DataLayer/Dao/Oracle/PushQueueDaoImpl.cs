/*
 * Oracle access to the rev_push_queue table, whose entries pair a subscriber with an event and
 * carry an o_lockeduntil time. Enqueue adds entries that are already unlocked. DequeueJoined
 * claims the oldest unlocked entries by pushing their lock time fifteen minutes ahead, and Delete
 * removes an entry once it has been handled. The read methods join each entry to its event
 * assignment and distribution record and turn every row into a PushQueueDaoJoinedEntry, using one
 * factory per table that resolves column ordinals once per reader. PeekJoined,
 * SelectQueueEdgeHeaders and GetEntryCount only read and never change lock times.
 */
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.Oracle
{
    internal class PushQueueDaoImpl : IPushQueueDao
    {
        private readonly ISchemaWisdom m_schemaWisdom = SchemaWisdomFactory.GetWisdom(DatabaseType.Oracle);

        /// <summary>
        /// Returns the joined rows for the entries with the smallest and largest o_entryid. With
        /// one entry, both subqueries yield the same id and IN matches it once; with an empty
        /// queue, both are null and nothing matches. The inner joins drop an entry that lacks an
        /// assignment or distribution record, and repeat an entry once for each match.
        /// </summary>
        public List<PushQueueDaoJoinedEntry> SelectQueueEdgeHeaders(IScopedConnection connection)
        {
            return ScopedCommand.Process(connection, cmd =>
                                                     {
                                                         cmd.CommandText = @"
                        select q.*, a.*, r.*
                            from rev_push_queue q
                            join rev_event_assgnmt a on q.o_eventid = a.o_eventid
                            join rev_distr_records r on a.o_distrrecid = r.o_distrrecid
                            where q.o_entryid in 
                                (select min(o_entryid) from rev_push_queue
                                 union all
                                 select max(o_entryid) from rev_push_queue
                                 )";

                                                         var results = new List<PushQueueDaoJoinedEntry>();
                                                         using (var reader = cmd.ExecuteReader())
                                                         {
                                                             // The factories are built before the first Read, so
                                                             // column ordinals are looked up once and reused for
                                                             // every row.
                                                             var pushAsm = new PushQueueDaoEntryFactory(reader);
                                                             var eventAsm = new EventAssignmentDaoImpl.EventAssignmentDaoEntryFactory(reader);
                                                             var distrAsm = new DistributionRecordDaoImpl.DistributionRecordDaoEntryFactory(reader);

                                                             while (reader.Read())
                                                             {
                                                                 var entry = new PushQueueDaoJoinedEntry(
                                                                     pushAsm.ConstructFromCurrentRow(reader),
                                                                     eventAsm.ConstructFromCurrentRow(reader),
                                                                     distrAsm.ConstructFromCurrentRow(reader));
                                                                 results.Add(entry);
                                                             }
                                                         }
                                                         return results;
                                                     });
        }

        /// <summary>
        /// COUNT(*) is read as Int32 and widened to ulong; if no row comes back the result is 0.
        /// </summary>
        public ulong GetEntryCount(IScopedConnection connection)
        {
            return ScopedCommand.Process<ulong>(connection, cmd =>
                                                     {
                                                         cmd.CommandText = "SELECT COUNT(*) FROM rev_push_queue";
                                                         using (var reader = cmd.ExecuteReader())
                                                         {
                                                             if (reader.Read())
                                                             {
                                                                 return (ulong) reader.GetInt32(0);
                                                             }
                                                             return 0;
                                                         }
                                                     });
        }

        /// <summary>
        /// Entry ids come from rev_object_id_seq, the same sequence that numbers object types, so
        /// they rise but have gaps. Setting o_lockeduntil to the current UTC time makes the entry
        /// eligible for DequeueJoined at once, since that method claims entries whose lock time is
        /// not in the future.
        /// </summary>
        public void Enqueue(IScopedConnection connection, ulong subscriber, ulong eventId)
        {
            ScopedCommand.Process(connection, cmd =>
                                                     {
                                                         cmd.CommandText = "INSERT INTO rev_push_queue (o_entryid, o_subscrid,o_eventid,o_lockeduntil) VALUES (rev_object_id_seq.NEXTVAL, :subscriber, :eventid, SYS_EXTRACT_UTC(SYSTIMESTAMP))";

                                                         var subscriberParam = cmd.CreateParameter();
                                                         subscriberParam.ParameterName = ":subscriber";
                                                         subscriberParam.DbType = DbType.Decimal;
                                                         subscriberParam.Direction = ParameterDirection.Input;
                                                         subscriberParam.Value = subscriber;
                                                         cmd.Parameters.Add(subscriberParam);

                                                         var eventIdParam = cmd.CreateParameter();
                                                         eventIdParam.ParameterName = ":eventid";
                                                         eventIdParam.DbType = DbType.Decimal;
                                                         eventIdParam.Direction = ParameterDirection.Input;
                                                         eventIdParam.Value = eventId;
                                                         cmd.Parameters.Add(eventIdParam);

                                                         cmd.ExecuteNonQuery();
                                                     });
        }

        /// <summary>
        /// Reads up to maxCount of the subscriber's entries with the lowest o_entryid, locked or
        /// not, without claiming them. ROW_NUMBER counts only that subscriber's entries, so
        /// maxCount 3 over ids 4, 8, 9 and 12 keeps 4, 8 and 9, and maxCount 0 returns nothing. No
        /// ORDER BY is applied, so rows arrive in whatever order the database returns them.
        /// </summary>
        public List<PushQueueDaoJoinedEntry> PeekJoined(IScopedConnection connection, uint maxCount, ulong subscriber)
        {
            return ScopedCommand.Process(connection, cmd =>
                                                     {
                                                         var subscriberParam = cmd.CreateParameter();
                                                         subscriberParam.ParameterName = ":subscrid";
                                                         subscriberParam.DbType = DbType.Decimal;
                                                         subscriberParam.Direction = ParameterDirection.Input;
                                                         subscriberParam.Value = subscriber;
                                                         cmd.Parameters.Add(subscriberParam);
            
            // maxCount is a uint formatted into the SQL text, so only digits enter the statement;
            // the subscriber goes through the bound parameter.
            var sql = string.Format(@"
                        SELECT q.*, a.*, r.*
                            FROM (SELECT r.*,ROW_NUMBER() OVER (ORDER BY o_entryid ASC) r_nr FROM rev_push_queue r WHERE r.o_subscrid = :subscrid) q
                            JOIN rev_event_assgnmt a ON q.o_eventid = a.o_eventid
                            JOIN rev_distr_records r ON a.o_distrrecid = r.o_distrrecid
                            WHERE q.r_nr <= {0}", maxCount);

                                                         cmd.CommandText = sql;

                                                     var results = new List<PushQueueDaoJoinedEntry>();
                        using (var reader = cmd.ExecuteReader())
                        {
                            var pushAsm = new PushQueueDaoEntryFactory(reader);
                            var eventAsm = new EventAssignmentDaoImpl.EventAssignmentDaoEntryFactory(reader);
                            var distrAsm = new DistributionRecordDaoImpl.DistributionRecordDaoEntryFactory(reader);

                            while (reader.Read())
                            {
                                var entry = new PushQueueDaoJoinedEntry(
                                    pushAsm.ConstructFromCurrentRow(reader),
                                    eventAsm.ConstructFromCurrentRow(reader),
                                    distrAsm.ConstructFromCurrentRow(reader));
                                results.Add(entry);
                            }
                        }
                        return results;
                                                     });
        }

        /// <summary>
        /// Claims and returns up to maxCount of the oldest entries whose lock time has passed,
        /// optionally for one subscriber only. It keeps those entries locked for fifteen minutes so
        /// other callers skip them. An entry that is not deleted within that time is handed out
        /// again.
        /// </summary>
        public List<PushQueueDaoJoinedEntry> DequeueJoined(IScopedConnection connection, uint maxCount, ulong? subscriber)
        {
            return ScopedCommand.Process(connection, cmd =>
                                                     {
                                                         var subscriberClause = "";
                                                         DbParameter subscriberParam;
                                                         // With no subscriber, the clause stays empty and
                                                         // entries of all subscribers compete by o_entryid.
                                                         if (subscriber.HasValue)
                                                         {
                                                             subscriberClause = "" +
                                                                                " AND o_subscrid = :subscrid" +
                                                                                "";

                                                             subscriberParam = cmd.CreateParameter();
                                                             subscriberParam.ParameterName = ":subscrid";
                                                             subscriberParam.DbType = DbType.Decimal;
                                                             subscriberParam.Direction = ParameterDirection.Input;
                                                             subscriberParam.Value = subscriber.Value;
                                                             cmd.Parameters.Add(subscriberParam);
                                                         }

                                                         // The block collects the ROWIDs of the chosen rows
                                                         // as text into the collection type rev_rowid_tt and
                                                         // locks them with FOR UPDATE, so a concurrent
                                                         // dequeue waits instead of claiming the same rows.
                                                         // It then moves their lock time forward and opens
                                                         // :ret_cursor on the joined rows for exactly those
                                                         // ROWIDs. The NO_DATA_FOUND handler opens a cursor
                                                         // with the same columns and a false condition, so
                                                         // the caller still gets a reader, just with no rows.
                                                         var template = @"
                            DECLARE
                                candidates rev_rowid_tt;
                            BEGIN
                                SELECT ROWIDTOCHAR(q.ROWID) BULK COLLECT INTO candidates 
                                    FROM rev_push_queue q
                                    WHERE q.ROWID IN 
                                            (
                                            SELECT t.r_id 
                                                FROM (
                                                     SELECT ROWID r_id,ROW_NUMBER() OVER (ORDER BY o_entryid) r_nr 
                                                        FROM rev_push_queue WHERE o_lockeduntil <= SYS_EXTRACT_UTC(SYSTIMESTAMP){1}
                                                     ) t
                                            WHERE t.r_nr <= {0}
                                            )
                                    FOR UPDATE OF q.o_lockeduntil;
                                UPDATE rev_push_queue
                                    SET o_lockeduntil = SYS_EXTRACT_UTC(SYSTIMESTAMP + INTERVAL '15' MINUTE)
                                    WHERE ROWID IN  (SELECT CHARTOROWID(column_value) FROM TABLE(CAST (candidates as rev_rowid_tt)));
                                OPEN :ret_cursor FOR SELECT q.*, a.*, r.*
                                    FROM rev_push_queue q
                                    JOIN rev_event_assgnmt a ON q.o_eventid = a.o_eventid
                                    JOIN rev_distr_records r ON a.o_distrrecid = r.o_distrrecid
                                    WHERE q.ROWID IN (SELECT CHARTOROWID(column_value) FROM TABLE(CAST (candidates as rev_rowid_tt)));
                            EXCEPTION WHEN NO_DATA_FOUND THEN
                                OPEN :ret_cursor FOR SELECT q.*, a.*, r.*
                                    FROM rev_push_queue q
                                    JOIN rev_event_assgnmt a ON q.o_eventid = a.o_eventid
                                    JOIN rev_distr_records r ON a.o_distrrecid = r.o_distrrecid
                                    WHERE 1 = 2;
                            END;";

                                                         // {0} fills in the row limit and {1} the subscriber
                                                         // filter. The filter sits inside the numbered
                                                         // subquery, so numbering counts only that
                                                         // subscriber's unlocked entries. Example: with
                                                         // maxCount 2, unlocked ids 5, 7 and 9, and id 3
                                                         // locked into the future, entries 5 and 7 are
                                                         // claimed.
                                                         var sql = string.Format(template,  maxCount, subscriberClause);

                                                         cmd.CommandText = m_schemaWisdom.FinalProcessStatement(sql);
                                                         // Adds the parameter behind :ret_cursor, which the
                                                         // block opens and whose rows the reader below
                                                         // iterates.
                                                         m_schemaWisdom.AddCursorParam(cmd);

                                                         var results = new List<PushQueueDaoJoinedEntry>();

                                                         using (var reader = cmd.ExecuteReader())
                                                         {
                                                             var pushAsm = new PushQueueDaoEntryFactory(reader);
                                                             var eventAsm = new EventAssignmentDaoImpl.EventAssignmentDaoEntryFactory(reader);
                                                             var distrAsm = new DistributionRecordDaoImpl.DistributionRecordDaoEntryFactory(reader);

                                                             while (reader.Read())
                                                             {
                                                                 var entry = new PushQueueDaoJoinedEntry(
                                                                     pushAsm.ConstructFromCurrentRow(reader),
                                                                     eventAsm.ConstructFromCurrentRow(reader),
                                                                     distrAsm.ConstructFromCurrentRow(reader));
                                                                 results.Add(entry);
                                                             }
                                                         }

                                                         // The cursor query has no ORDER BY, so the results
                                                         // are sorted by queue row id here to return them
                                                         // oldest first.
                                                         return results
                                                             .OrderBy(e => e.QueueRow.QueueRowId)
                                                             .ToList();
                                                     });
        }

        /// <summary>
        /// Removes one entry by id; an id that is not present deletes nothing and raises no error.
        /// </summary>
        public void Delete(IScopedConnection connection, ulong entryId)
        {
            ScopedCommand.Process(connection, cmd =>
                                                     {
                                                         var entryIdParam = cmd.CreateParameter();
                                                         entryIdParam.ParameterName = ":entryid";
                                                         entryIdParam.DbType = DbType.Decimal;
                                                         entryIdParam.Direction = ParameterDirection.Input;
                                                         entryIdParam.Value = entryId;
                                                         cmd.Parameters.Add(entryIdParam);
                                                         cmd.CommandText = "DELETE FROM rev_push_queue WHERE o_entryid = :entryid";
                                                         cmd.ExecuteNonQuery();
                                                     });
        }

        /// <summary>
        /// Turns the queue columns of a joined reader's current row into a PushQueueDaoEntry, and
        /// each read method above uses it. Ordinals are looked up by column name at construction.
        /// When the reader has no rows they stay 0, which does no harm because
        /// ConstructFromCurrentRow is then never called.
        /// </summary>
        public class PushQueueDaoEntryFactory
   {
       public PushQueueDaoEntryFactory(DbDataReader reader)
       {
           EntryIdOrd = reader.HasRows ? reader.GetOrdinal("o_entryid") : 0;
           EventOrd = reader.HasRows ? reader.GetOrdinal("o_eventid") : 0;
           SubscridOrd = reader.HasRows ? reader.GetOrdinal("o_subscrid") : 0;
       }

       /// <summary>
       /// Each id is an Oracle number, so it is read as a decimal and narrowed to ulong.
       /// </summary>
       public PushQueueDaoEntry ConstructFromCurrentRow(DbDataReader reader)
       {
           var entryId = (ulong) reader.GetDecimal(EntryIdOrd);
           var eventId = (ulong) reader.GetDecimal(EventOrd);
           var subscrid = (ulong) reader.GetDecimal(SubscridOrd);

           return new PushQueueDaoEntry(entryId, eventId, subscrid);
       }

       protected int SubscridOrd { get; private set; }
       protected int EventOrd { get; private set; }
       protected int EntryIdOrd { get; private set; }
   }
    }
}
