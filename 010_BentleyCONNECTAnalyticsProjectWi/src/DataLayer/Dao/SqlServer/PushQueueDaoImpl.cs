/*
 * Reads and writes the rev_push_queue table, whose rows pair a subscriber with an event. Enqueue
 * adds rows that are due at once. DequeueJoined claims the oldest due rows by pushing their lock
 * time 15 minutes ahead and returns them, and Delete removes a row once it is handled; a claimed
 * row left undeleted becomes due again when its lock expires. PeekJoined and
 * SelectQueueEdgeHeaders read without claiming. Each read joins the queue row to its event
 * assignment and distribution record, and per-reader factories build the three parts using column
 * ordinals resolved by name.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.SqlServer
{
    internal class PushQueueDaoImpl : IPushQueueDao
    {
        #region Content Reader
        /// <summary>
        /// Resolves the queue column ordinals once per reader so each row is read by index. When
        /// the reader has no rows the ordinals stay at 0, and they are never used because Read then
        /// returns false.
        /// </summary>
        public class PushQueueDaoEntryFactory
        {
            public PushQueueDaoEntryFactory(DbDataReader reader)
            {
                EntryIdOrd = (reader.HasRows) ? reader.GetOrdinal("o_entryid") : 0;
                EventOrd = (reader.HasRows) ? reader.GetOrdinal("o_eventid") : 0;
                SubscridOrd = (reader.HasRows) ? reader.GetOrdinal("o_subscrid") : 0;
            }

            public PushQueueDaoEntry ConstructFromCurrentRow(DbDataReader reader)
            {
                // The id columns are read as decimal and cast to UInt64, matching the Decimal
                // parameters this class sends for the same columns.
                var entryId = (UInt64)reader.GetDecimal(this.EntryIdOrd);
                var eventId = (UInt64)reader.GetDecimal(this.EventOrd);
                var subscriber = (UInt64)reader.GetDecimal(this.SubscridOrd);
                return new PushQueueDaoEntry(entryId, eventId, subscriber);
            }

            protected int SubscridOrd { get; private set; }
            protected int EventOrd { get; private set; }
            protected int EntryIdOrd { get; private set; }
        }
        #endregion

        #region IPushQueueDao
        /// <summary>
        /// Returns the joined rows for the oldest and newest entry ids. On an empty queue min and
        /// max are both null, nothing matches and the list is empty. With a single entry both give
        /// the same id, and that entry comes back once per matching join. A queue row with no
        /// matching assignment or record is dropped by the inner joins.
        /// </summary>
        public List<PushQueueDaoJoinedEntry> SelectQueueEdgeHeaders(IScopedConnection connection)
        {
            return connection.Process((DbCommand cmd) =>
            {
                cmd.CommandText = @"
                        select q.*, a.*, r.*
                            from rev_push_queue as q
                            join rev_event_assgnmt a on q.o_eventid = a.o_eventid
                            join rev_distr_records r on a.o_distrrecid = r.o_distrrecid
                            where q.o_entryid in 
                                (select min(o_entryid) from rev_push_queue
                                 union all
                                 select max(o_entryid) from rev_push_queue
                                 );";
                var result = new List<PushQueueDaoJoinedEntry>();
                using (var reader = cmd.ExecuteReader())
                {
                    var queueFactory = new PushQueueDaoEntryFactory(reader);
                    var assignmentFactory = new EventAssignmentDaoImpl.EventAssignmentDaoEntryFactory(reader);
                    var recordFactory = new DistributionRecordDaoImpl.DistributionRecordDaoEntryFactory(reader);
                    while (reader.Read())
                    {
                        var record = new PushQueueDaoJoinedEntry(
                            queueFactory.ConstructFromCurrentRow(reader),
                            assignmentFactory.ConstructFromCurrentRow(reader),
                            recordFactory.ConstructFromCurrentRow(reader));
                        result.Add(record);
                    }
                }
                return result;
            });
        }

        /// <summary>
        /// count(*) comes back as a SQL int, hence GetInt32 before widening; if no row is read the
        /// count is 0.
        /// </summary>
        public UInt64 GetEntryCount(IScopedConnection connection)
        {
            return connection.Process((DbCommand cmd) =>
            {
                cmd.CommandText = "select count(*) from rev_push_queue;";
                using (var reader = cmd.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        return (UInt64)reader.GetInt32(0);
                    }
                }
                return (UInt64)0;
            });
        }

        public void Enqueue(IScopedConnection connection, ulong subscriber, ulong eventId)
        {
            connection.Process((DbCommand cmd) =>
            {
                // o_lockeduntil is set to the current UTC time, so the new entry already passes
                // DequeueJoined's o_lockeduntil <= getutcdate() test. The entry id is not supplied
                // here.
                cmd.CommandText = string.Format("insert into rev_push_queue ([o_subscrid],[o_eventid], [o_lockeduntil]) values (@subscriber, @eventid, getutcdate())");
                DbParameter param = cmd.CreateParameter();
                param.ParameterName = "@subscriber";
                param.DbType = System.Data.DbType.Decimal;
                param.Direction = System.Data.ParameterDirection.Input;
                param.Value = subscriber;
                cmd.Parameters.Add(param);
                param = cmd.CreateParameter();
                param.ParameterName = "@eventid";
                param.DbType = System.Data.DbType.Decimal;
                param.Direction = System.Data.ParameterDirection.Input;
                param.Value = eventId;
                cmd.Parameters.Add(param);
                cmd.ExecuteNonQuery();
            });
        }

        /// <summary>
        /// Reads up to maxCount joined rows for one subscriber, oldest entry first, without
        /// changing any lock. The same rows can therefore be peeked repeatedly and can still be
        /// dequeued. The limit is formatted into the SQL and counts joined rows; a limit of 0
        /// returns none.
        /// </summary>
        public List<PushQueueDaoJoinedEntry> PeekJoined(IScopedConnection connection, uint maxCount, ulong subscriber)
        {
            return connection.Process((DbCommand cmd) =>
            {
                DbParameter param;
                param = cmd.CreateParameter();
                param.ParameterName = @"@subscrid";
                param.DbType = DbType.Decimal;
                param.Direction = ParameterDirection.Input;
                param.Value = subscriber;
                cmd.Parameters.Add(param);

                cmd.CommandText = string.Format(@"
                        select top ({0}) q.*, a.*, r.*
                            from rev_push_queue as q
                            join rev_event_assgnmt a on q.o_eventid = a.o_eventid
                            join rev_distr_records r on a.o_distrrecid = r.o_distrrecid
                            where q.[o_subscrid] = @subscrid order by q.o_entryid asc;", maxCount);
                var result = new List<PushQueueDaoJoinedEntry>();
                using (var reader = cmd.ExecuteReader())
                {
                    var queueFactory = new PushQueueDaoEntryFactory(reader);
                    var assignmentFactory = new EventAssignmentDaoImpl.EventAssignmentDaoEntryFactory(reader);
                    var recordFactory = new DistributionRecordDaoImpl.DistributionRecordDaoEntryFactory(reader);
                    while (reader.Read())
                    {
                        var record = new PushQueueDaoJoinedEntry(
                            queueFactory.ConstructFromCurrentRow(reader),
                            assignmentFactory.ConstructFromCurrentRow(reader),
                            recordFactory.ConstructFromCurrentRow(reader));
                        result.Add(record);
                    }
                }
                return result;
            });
        }

        /// <summary>
        /// Claims up to maxCount of the oldest entries whose lock has expired, for one subscriber
        /// or, when subscriber is null, for all. The update moves each lock 15 minutes ahead: an
        /// entry claimed at 10:00 UTC is skipped by other dequeues until 10:15. The OUTPUT clause
        /// returns the updated queue columns joined with assignment and record, and UPDLOCK holds
        /// update locks on the rows the inner select chooses.
        /// </summary>
        public List<PushQueueDaoJoinedEntry> DequeueJoined(IScopedConnection connection, uint maxCount, ulong? subscriber)
        {
            return connection.Process((DbCommand cmd) =>
            {
                // Stays empty when no subscriber is given, so the inner select then filters on
                // lock time alone.
                string subCheck = "";
                if (subscriber.HasValue)
                {
                    subCheck = " and [o_subscrid] = @subscrid";
                    DbParameter param = cmd.CreateParameter();
                    param.ParameterName = "@subscrid";
                    param.DbType = DbType.Decimal;
                    param.Direction = ParameterDirection.Input;
                    param.Value = subscriber.Value;
                    cmd.Parameters.Add(param);
                }
                cmd.CommandText = string.Format(@"
                        update q
                            set [o_lockeduntil] = DATEADD(minute, 15, getutcdate())
                            output inserted.*, a.*, r.*
                            from rev_push_queue as q
                            join rev_event_assgnmt a on q.o_eventid = a.o_eventid
                            join rev_distr_records r on a.o_distrrecid = r.o_distrrecid
                            where q.o_entryid in (select top ({0}) o_entryid from rev_push_queue with (UPDLOCK) where [o_lockeduntil] <= getutcdate(){1} order by o_entryid asc);", maxCount, subCheck);
                var result = new List<PushQueueDaoJoinedEntry>();
                using (var reader = cmd.ExecuteReader())
                {
                    var queueFactory = new PushQueueDaoEntryFactory(reader);
                    var assignmentFactory = new EventAssignmentDaoImpl.EventAssignmentDaoEntryFactory(reader);
                    var recordFactory = new DistributionRecordDaoImpl.DistributionRecordDaoEntryFactory(reader);
                    while (reader.Read())
                    {
                        var record = new PushQueueDaoJoinedEntry(
                            queueFactory.ConstructFromCurrentRow(reader),
                            assignmentFactory.ConstructFromCurrentRow(reader),
                            recordFactory.ConstructFromCurrentRow(reader));
                        result.Add(record);
                    }
                }
                // OUTPUT rows have no guaranteed order, so the list is sorted by QueueRowId before
                // it is returned.
                return result.OrderBy(e => e.QueueRow.QueueRowId).ToList();
            });
        }

        /// <summary>
        /// Removes a handled entry by id; an id that no longer exists deletes nothing and raises no
        /// error.
        /// </summary>
        public void Delete(IScopedConnection connection, UInt64 entryId)
        {
            connection.Process(
                (DbCommand cmd) =>
                {
                    DbParameter param;
                    param = cmd.CreateParameter();
                    param.ParameterName = @"@entryid";
                    param.DbType = DbType.Decimal;
                    param.Direction = ParameterDirection.Input;
                    param.Value = entryId;
                    cmd.Parameters.Add(param);
                    cmd.CommandText = @"delete from rev_push_queue where [o_entryid] = @entryid;";
                    cmd.ExecuteNonQuery();
                });
        }
        #endregion
    }
}
