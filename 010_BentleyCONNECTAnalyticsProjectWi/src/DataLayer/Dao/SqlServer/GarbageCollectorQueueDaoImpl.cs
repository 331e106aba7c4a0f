/*
 * Keeps a SQL Server work queue of garbage-collection tasks in rev_gc_queue, where each row pairs
 * an object GUID with a distribution record id and carries a lease time in o_lockeduntil.
 * EnqueueTask first looks for an existing row for the same pair whose lease has run out and reuses
 * its id, and inserts a new row only when none is found. PullTopEntry leases the oldest available
 * row for two minutes and returns it. The caller then calls DeleteEntry with that id once the task
 * is done. Ids are decimal on the database side and UInt64 in code, so every value crossing the
 * boundary goes through a Decimal cast.
 */
using System;
using System.Data;
using System.Data.Common;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.SqlServer
{
    internal class GarbageCollectorQueueDaoImpl : IGarbageCollectorQueueDao
    {
        public UInt64 GetEntryCount(IScopedConnection connection)
        {
            // count(*) comes back as an int, which is why the reader uses GetInt32 before widening
            // to ulong.
            return ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = "select count(*) from rev_gc_queue;";

                using (DbDataReader reader = cmd.ExecuteReader())
                {
                    if (reader.Read())
                        return (ulong)reader.GetInt32(0);
                }

                // Reached only if the reader yields no row, so the count falls back to zero.
                return 0UL;
            });
        }

        public UInt64 EnqueueTask(IScopedConnection connection, Guid objGuid, UInt64 distRecordId)
        {
            var queueId = ScopedCommand.Process(connection, cmd =>
            {
                // Only rows whose lease has expired (o_lockeduntil <= now) are reused. A row that
                // PullTopEntry is currently leasing is skipped, so the same pair gets a second row
                // rather than being folded into one that is in progress. The updlock hint takes
                // update locks on the rows it reads.
                cmd.CommandText = $@"
                            select top(1) [o_entryid]
                                from [rev_gc_queue] WITH (updlock)
                                where [o_objguid] = @objguid
                                and [o_distrrecid] = @recid
                                and [o_lockeduntil] <= getutcdate();";

                var paramObjGuid = cmd.CreateParameter();
                paramObjGuid.ParameterName = "@objguid";
                paramObjGuid.DbType = DbType.Guid;
                paramObjGuid.Direction = ParameterDirection.Input;
                paramObjGuid.Value = objGuid;
                cmd.Parameters.Add(paramObjGuid);

                var paramRecId = cmd.CreateParameter();
                paramRecId.ParameterName = "@recid";
                paramRecId.Direction = ParameterDirection.Input;
                // The id travels as Decimal, matching how o_entryid and o_distrrecid are read back
                // with GetDecimal. No DbType is set, so the provider infers it from the Decimal
                // value.
                paramRecId.Value = (Decimal) distRecordId;
                cmd.Parameters.Add(paramRecId);

                using (DbDataReader reader = cmd.ExecuteReader())
                {
                    // A null result tells the code below that no reusable row exists and an insert
                    // is needed.
                    if (!reader.Read())
                        return (UInt64?) null;

                    var ordEntryId = reader.GetOrdinal("o_entryid");
                    UInt64 entryId = (UInt64)reader.GetDecimal(ordEntryId);
                    
                    return entryId;
                }
            });

            if (queueId != null)
                return queueId.Value;

            return ScopedCommand.Process(connection, cmd =>
            {
                // The new row's lease is set to the current time, so PullTopEntry's "o_lockeduntil
                // <= now" test picks it up at once. SCOPE_IDENTITY returns the identity value
                // generated by this insert as a numeric, hence the Decimal output parameter.
                cmd.CommandText = @"
                            insert into rev_gc_queue ([o_objguid], [o_distrrecid], [o_lockeduntil])
                                values (@objguid, @recid, getutcdate());
                            set @idParam = SCOPE_IDENTITY();";

                var paramObjGuid = cmd.CreateParameter();
                paramObjGuid.ParameterName = "@objguid";
                paramObjGuid.DbType = DbType.Guid;
                paramObjGuid.Direction = ParameterDirection.Input;
                paramObjGuid.Value = objGuid;
                cmd.Parameters.Add(paramObjGuid);

                var paramRecId = cmd.CreateParameter();
                paramRecId.ParameterName = "@recid";
                paramRecId.Direction = ParameterDirection.Input;
                paramRecId.Value = (Decimal) distRecordId;
                cmd.Parameters.Add(paramRecId);

                var paramLastId = cmd.CreateParameter();
                paramLastId.ParameterName = "@idParam";
                paramLastId.DbType = DbType.Decimal;
                paramLastId.Direction = ParameterDirection.Output;
                cmd.Parameters.Add(paramLastId);

                cmd.ExecuteNonQuery();

                // Value is an object holding a boxed decimal, so it must be unboxed to Decimal
                // before it can be converted to UInt64.
                return (UInt64) (Decimal) paramLastId.Value;
            });
        }

        public GarbageCollectorQueueDaoEntry PullTopEntry(IScopedConnection connection)
        {
            var entry = ScopedCommand.Process(connection, cmd =>
            {
                // Leasing and reading happen in one statement. The inner select picks the lowest
                // o_entryid whose lease has expired, the update pushes its lease two minutes past
                // now, and OUTPUT returns the leased row. For example, a row pulled at time T is
                // skipped by every pull until T+2 minutes. If it has not been deleted by then, it
                // becomes pullable again.
                cmd.CommandText = $@"
                            update [rev_gc_queue]
                            set [o_lockeduntil] = DATEADD(minute, 2, getutcdate())
                            output inserted.[o_entryid], inserted.[o_objguid], inserted.[o_distrrecid]
                            where [o_entryid] in
                                (select top(1) [o_entryid]
                                from [rev_gc_queue] WITH (updlock)
                                where [o_lockeduntil] <= getutcdate()
                                order by [o_entryid] asc);";

                using (DbDataReader reader = cmd.ExecuteReader())
                {
                    // No row has an expired lease, so the queue has nothing to hand out and the
                    // caller gets null.
                    if (!reader.Read())
                        return null;

                    int ordEntryId = reader.GetOrdinal("o_entryid");
                    int ordObjGuid = reader.GetOrdinal("o_objguid");
                    int ordRecordId = reader.GetOrdinal("o_distrrecid");

                    UInt64 entryId = (UInt64)reader.GetDecimal(ordEntryId);
                    Guid objGuid = reader.GetGuid(ordObjGuid);
                    UInt64 distRecordId = (UInt64)reader.GetDecimal(ordRecordId);

                    return new GarbageCollectorQueueDaoEntry(entryId, objGuid, distRecordId);
                }
            });

            return entry;
        }

        public void DeleteEntry(IScopedConnection connection, UInt64 queueEntryId)
        {
            ScopedCommand.Process(connection, cmd =>
            {
                // Removes the row by id regardless of its lease. An id that no longer exists
                // simply affects zero rows.
                cmd.CommandText = "delete from rev_gc_queue where [o_entryid] = @entryid";

                var paramEntryId = cmd.CreateParameter();
                paramEntryId.ParameterName = "@entryid";
                paramEntryId.Direction = ParameterDirection.Input;
                paramEntryId.Value = (Decimal) queueEntryId;
                cmd.Parameters.Add(paramEntryId);

                cmd.ExecuteNonQuery();
            });
        }
    }
}
