/*
 * Keeps the rev_event_assgnmt rows, each tying a distribution record and a subscription to a
 * source record, revision, origin, timestamp and a 'Y'/'N' published flag. Every public method
 * sends one parameterized batch through ScopedCommand.Process on the caller's IScopedConnection.
 * Most Derive methods and both Introduce methods read one rev_distr_queue entry, find active
 * rev_subscriber rows by walking rev_curr_hierarchy upward with recursive CTEs, and MERGE one
 * candidate per subscription, inserting only where no row with the same distribution record,
 * source record and subscription exists. List results pass through the private Select helper and
 * EventAssignmentDaoEntryFactory; SetPublished marks rows and PurgePublishedEventsNotInQueue
 * deletes published ones.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.SqlServer
{
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.Common;
    using System.Linq;
    using CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
    using CONNECT.Analytics.UploadClient;

    /// <summary>
    /// Has no fields of its own: each method builds its command inside the callback given to
    /// ScopedCommand.Process, so all state lives in the database and in the connection passed in.
    /// Identifiers are ulong in C# and cross into SQL as decimal, both when bound as parameters and
    /// when read back with GetDecimal.
    /// </summary>
    internal class EventAssignmentDaoImpl : IEventAssignmentDao
    {
        /// <summary>
        /// Inserts exactly one assignment built from the given values and returns the o_eventid the
        /// database generated for it. Unlike the MERGE-based methods below, this batch does no
        /// check for an existing row with the same distribution record, source record and
        /// subscription, so calling it twice with the same values sends two inserts.
        /// </summary>
        public ulong RecordEvent(IScopedConnection connection, ulong distRecordId,
                                 ulong subscrId, bool ispublished, RevisionRecordOrigin eventorigin, ulong sourcerecord,
                                 ulong sourcerevision, UtcDateTime eventtimestamp)
        {
            // The callback receives the command to fill and run, and whatever it returns becomes
            // this method's result.
            return ScopedCommand.Process(
                connection,
                cmd =>
                    {
                        // The OUTPUT clause hands back the new o_eventid as a one-row result set
                        // in the same round trip, which is why the command is run with
                        // ExecuteReader rather than ExecuteNonQuery.
                        cmd.CommandText =
                            @"
                    insert into rev_event_assgnmt ( [o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp] ) 
                    output inserted.[o_eventid]
                    values (@distrrecid, @subscr, @ispublished, @eventorigin, @sourcerecord, @sourcerevision, @eventtimestamp);
                    ";
                        var p = cmd.CreateParameter();
                        p.ParameterName = "@distrrecid";
                        p.Direction = ParameterDirection.Input;
                        // ulong is converted to decimal because decimal covers the whole ulong
                        // range, 0 to 18446744073709551615, which a signed 64-bit type does not;
                        // every id parameter in this class is sent the same way.
                        p.Value = new decimal(distRecordId);
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@subscr";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal(subscrId);
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@ispublished";
                        p.DbType = DbType.String;
                        p.Direction = ParameterDirection.Input;
                        // The flag is written as the string 'Y' or 'N'; the factory below turns it
                        // back into a bool by comparing case-insensitively with "Y", so any other
                        // stored value reads as false.
                        p.Value = ispublished ? "Y" : "N";
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@eventorigin";
                        p.DbType = DbType.String;
                        p.Direction = ParameterDirection.Input;
                        // The origin travels as the string from ToDbString and is read back by
                        // GetEventOrigin in the factory, so the two must agree on the text for
                        // every RevisionRecordOrigin value stored here.
                        p.Value = eventorigin.ToDbString();
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@sourcerecord";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal(sourcerecord);
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@sourcerevision";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal(sourcerevision);
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@eventtimestamp";
                        // DateTime2 is set explicitly so the value is not sent as the narrower
                        // DateTime type, which rounds to about 3 ms and cannot hold dates before
                        // 1753.
                        p.DbType = DbType.DateTime2;
                        p.Direction = ParameterDirection.Input;
                        p.Value = eventtimestamp.Value;
                        cmd.Parameters.Add(p);

                        using (var reader = cmd.ExecuteReader())
                        {
                            // The result of Read is not checked: the single-row insert yields
                            // exactly one OUTPUT row and GetDecimal(0) reads the id from it. The
                            // explicit decimal-to-ulong cast throws OverflowException for a
                            // negative value.
                            reader.Read();
                            return (ulong)reader.GetDecimal(0);
                        }
                    });
        }

        public ulong? RecordSubscriptionEvent(IScopedConnection connection, ulong distRecordId, ulong subscrId)
        {
            // The type argument ulong? is given explicitly because the lambda returns both a ulong
            // and null, and C# cannot infer a common return type from those two alone.
            return ScopedCommand.Process<ulong?>(
                connection,
                cmd =>
                    {
                        // Before SQL Server 2008 you need to use (rowlock), but that is NOT valid on SQL SERVER 2008, 
                        // where you need to use (rowlockx, holdlock) hint instead.
                        // So we are using UPDLOCK in order to keep all identical queries. See:
                        //      http://social.msdn.microsoft.com/Forums/en/transactsql/thread/ac3cf85a-9dd5-461c-879b-e5ac9c6bef78
                        cmd.CommandText =
                            @"
                    merge rev_event_assgnmt with (UPDLOCK) as target 
                    using (values (@distrrecid, @subscr, N'N', N'S', 0, convert(numeric(20,0),convert(bigint,@@DBTS)), getutcdate())) 
                        as source ([o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp]) 
                        on target.[o_distrrecid] = source.[o_distrrecid] and target.[o_sourcerecord] = source.[o_sourcerecord] and target.[o_subscrid] = source.[o_subscrid]
                    when not matched then 
                        insert ( [o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp] ) 
                        values ( source.[o_distrrecid], source.[o_subscrid], source.[o_ispublished], source.[o_eventorigin], source.[o_sourcerecord], source.[o_sourcerevision], source.[o_eventtimestamp])
                    output inserted.[o_eventid];
                    ";

                        // @@DBTS yields a binary value; the batch converts it to bigint and then
                        // to numeric(20,0) so it lands in the revision column in the same numeric
                        // form the other ids use. Only the two key values are parameters; every
                        // other column value comes from the batch itself.
                        var p = cmd.CreateParameter();
                        p.ParameterName = "@distrrecid";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal(distRecordId);
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@subscr";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal(subscrId);
                        cmd.Parameters.Add(p);

                        using (var reader = cmd.ExecuteReader())
                        {
                            // MERGE emits an OUTPUT row only for rows it inserted, so when a
                            // matching row already exists the reader is empty, Read returns false
                            // and the method returns null instead of an id.
                            if (reader.Read())
                            {
                                return (ulong)reader.GetDecimal(0);
                            }
                            return null;
                        }
                    });
        }

        /// <summary>
        /// Returns every assignment of one distribution record, whatever its subscription or
        /// published state, ordered by revision ascending with ties broken by o_eventid. An unknown
        /// distribution record gives an empty list rather than null, since Select always returns a
        /// new list.
        /// </summary>
        public List<EventAssignmentDaoEntry> SelectAssignments(IScopedConnection connection, ulong distRecordId)
        {
            // Process passes Select's list straight back as the method's result.
            return ScopedCommand.Process(
                connection,
                cmd =>
                    {
                        cmd.CommandText =
                            @"
                    select [o_eventid], [o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin],
                           [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp]
                    from rev_event_assgnmt 
                    where [o_distrrecid] = @distRecordId
                    order by [o_sourcerevision] asc, [o_eventid] asc";
                        var p = cmd.CreateParameter();
                        p.ParameterName = "@distRecordId";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal(distRecordId);
                        cmd.Parameters.Add(p);

                        return Select(cmd);
                    });
        }

        /// <summary>
        /// Loads one assignment by its event id. SingleOrDefault returns null when no row matches
        /// and throws InvalidOperationException if more than one row comes back, so callers must be
        /// ready for a null result.
        /// </summary>
        public EventAssignmentDaoEntry LoadEntryById(IScopedConnection connection, ulong eventId)
        {
            return ScopedCommand.Process(
                connection,
                cmd =>
                    {
                        cmd.CommandText =
                            @"
                    select [o_eventid], [o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin],
                           [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp]
                    from rev_event_assgnmt 
                    where [o_eventid] = @eventid";
                        var p = cmd.CreateParameter();
                        p.ParameterName = "@eventid";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal(eventId);
                        cmd.Parameters.Add(p);

                        return Select(cmd).SingleOrDefault();
                    });
        }

        /// <summary>
        /// Copies a single rev_distr_queue entry into an assignment for that entry's own
        /// distribution record and subscription: o_revoper becomes the origin, o_revseqno the
        /// revision and o_revtime the timestamp, with the flag starting at 'N'. If the queue id
        /// does not exist the source is empty and nothing happens; if an assignment with the same
        /// distribution record, source record and subscription already exists, nothing is inserted
        /// either, so repeating the call for the same entry has no further effect.
        /// </summary>
        public void DeriveFromSubscriptionChangeTask(IScopedConnection connection, ulong queueEntryId)
        {
            ScopedCommand.Process(
                connection,
                cmd =>
                {
                    // Before SQL Server 2008 you need to use (rowlock), but that is NOT valid on SQL SERVER 2008, 
                    // where you need to use (rowlockx, holdlock) hint instead.
                    // So we are using UPDLOCK in order to keep all identical queries. See:
                    //      http://social.msdn.microsoft.com/Forums/en/transactsql/thread/ac3cf85a-9dd5-461c-879b-e5ac9c6bef78
                    cmd.CommandText =
                            @"
                    merge rev_event_assgnmt with (UPDLOCK) as target 
                    using (
                            select dq.[o_distrrecid], dq.[o_subscrid], N'N', dq.[o_revoper], dq.[o_sourcerecord], dq.[o_revseqno], dq.[o_revtime]
                            from rev_distr_queue dq
                            where dq.o_entryid = @queueEntryId
                            ) 
                        as source ([o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp]) 
                        on target.[o_distrrecid] = source.[o_distrrecid] and target.[o_sourcerecord] = source.[o_sourcerecord] and target.[o_subscrid] = source.[o_subscrid]
                    when not matched then 
                        insert ( [o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp] ) 
                        values ( source.[o_distrrecid], source.[o_subscrid], source.[o_ispublished], source.[o_eventorigin], source.[o_sourcerecord], source.[o_sourcerevision], source.[o_eventtimestamp]);
                        ";
                    
                    // queueEntryId is the only input; every other value of the new row is read
                    // from the queue row inside the batch.
                    var p = cmd.CreateParameter();
                    p.ParameterName = "@queueEntryId";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal(queueEntryId);
                    cmd.Parameters.Add(p);

                    // ExecuteNonQuery suffices because this MERGE has no OUTPUT clause; callers
                    // cannot tell from here whether a row was inserted.
                    cmd.ExecuteNonQuery();
                });
        }

        /// <summary>
        /// Like DeriveFromSubscriptionChangeTask, but inserts the queue entry's event both for the
        /// queue's own distribution record and for the distribution record of each direct child of
        /// parentGuid in the given hierarchy type, all under the queue entry's subscription. Only
        /// one level of children is taken; grandchildren are not visited.
        /// </summary>
        public void DeriveFromSubscriptionChangeTaskOntoSelfAndChildren(IScopedConnection connection, ulong queueEntryId, Guid parentGuid, HierarchyType hierarchyType)
        {
            ScopedCommand.Process(
                connection,
                cmd =>
                {
                    // Before SQL Server 2008 you need to use (rowlock), but that is NOT valid on SQL SERVER 2008, 
                    // where you need to use (rowlockx, holdlock) hint instead.
                    // So we are using UPDLOCK in order to keep all identical queries. See:
                    //      http://social.msdn.microsoft.com/Forums/en/transactsql/thread/ac3cf85a-9dd5-461c-879b-e5ac9c6bef78
                    cmd.CommandText =
                            @"
                    merge rev_event_assgnmt with (UPDLOCK) as target 
                    using (
                            select coalesce(ids.o_distrrecid, dq.[o_distrrecid]), dq.[o_subscrid], N'N', dq.[o_revoper], dq.[o_sourcerecord], dq.[o_revseqno], dq.[o_revtime]
                            from rev_distr_queue dq
                            cross join 
                                 (select null o_distrrecid
                                  union 
                                  select h.[o_distrrecid]
                                  from rev_curr_hierarchy h
                                  where h.o_parentguid = @parentguid and h.[o_hierarchytype] = @hierarchytype
                                 ) ids
                            where dq.o_entryid = @queueEntryId
                            ) 
                        as source ([o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp]) 
                        on target.[o_distrrecid] = source.[o_distrrecid] and target.[o_sourcerecord] = source.[o_sourcerecord] and target.[o_subscrid] = source.[o_subscrid]
                    when not matched then 
                        insert ( [o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp] )
                        values ( source.[o_distrrecid], source.[o_subscrid], source.[o_ispublished], source.[o_eventorigin], source.[o_sourcerecord], source.[o_sourcerevision], source.[o_eventtimestamp]);
                        ";
                    
                    // The inner union yields one null row plus one row per child's o_distrrecid,
                    // and coalesce turns the null row into the queue's own o_distrrecid. Example:
                    // a queue entry with distribution record 10 and children with 21 and 22 gives
                    // candidates 10, 21 and 22, each checked separately by the MERGE. Union
                    // removes duplicate ids, and with no children only 10 is tried.
                    var p = cmd.CreateParameter();
                    p.ParameterName = "@queueEntryId";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal(queueEntryId);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@parentGuid";
                    p.DbType = DbType.Guid;
                    p.Direction = ParameterDirection.Input;
                    p.Value = parentGuid;
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@hierarchytype";
                    p.Direction = ParameterDirection.Input;
                    // HierarchyType is sent as its int value wrapped in decimal, the same form
                    // used for o_hierarchytype in every batch here, so the enum's numeric values
                    // decide which hierarchy rows match.
                    p.Value = new decimal((int) hierarchyType);
                    cmd.Parameters.Add(p);

                    // Candidates already present for one distribution record are skipped
                    // individually, so repeating the call inserts only the ones still missing.
                    cmd.ExecuteNonQuery();
                });
        }

        /// <summary>
        /// Assigns the queue entry's event, under the queue entry's subscription, to the
        /// distribution record of objectGuid itself within the given hierarchy type instead of to
        /// the queue's own distribution record. If objectGuid has no row of that type the cross
        /// join is empty and nothing is inserted; if it has several, each row's o_distrrecid is
        /// tried.
        /// </summary>
        public void DeriveFromSubscriptionChangeTaskOntoObject(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType hierarchyType)
        {
            ScopedCommand.Process(
                connection,
                cmd =>
                {
                    // Before SQL Server 2008 you need to use (rowlock), but that is NOT valid on SQL SERVER 2008, 
                    // where you need to use (rowlockx, holdlock) hint instead.
                    // So we are using UPDLOCK in order to keep all identical queries. See:
                    //      http://social.msdn.microsoft.com/Forums/en/transactsql/thread/ac3cf85a-9dd5-461c-879b-e5ac9c6bef78
                    cmd.CommandText =
                            @"
                    merge rev_event_assgnmt with (UPDLOCK) as target 
                    using (
                            select h.[o_distrrecid], dq.[o_subscrid], N'N', dq.[o_revoper], dq.[o_sourcerecord], dq.[o_revseqno], dq.[o_revtime]
                            from rev_distr_queue dq
                            cross join rev_curr_hierarchy h
                            where dq.o_entryid = @queueEntryId
                            and h.o_objguid = @parentguid and h.[o_hierarchytype] = @hierarchytype
                            ) 
                        as source ([o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp]) 
                        on target.[o_distrrecid] = source.[o_distrrecid] and target.[o_sourcerecord] = source.[o_sourcerecord] and target.[o_subscrid] = source.[o_subscrid]
                    when not matched then 
                        insert ( [o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp] )
                        values ( source.[o_distrrecid], source.[o_subscrid], source.[o_ispublished], source.[o_eventorigin], source.[o_sourcerecord], source.[o_sourcerevision], source.[o_eventtimestamp]);
                        ";
                    
                    var p = cmd.CreateParameter();
                    p.ParameterName = "@queueEntryId";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal(queueEntryId);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@parentGuid";
                    p.DbType = DbType.Guid;
                    p.Direction = ParameterDirection.Input;
                    // objectGuid is bound to the parameter the batch calls @parentguid, and there
                    // it is compared with o_objguid, so in this method that name stands for the
                    // object itself.
                    p.Value = objectGuid;
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@hierarchytype";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal((int) hierarchyType);
                    cmd.Parameters.Add(p);

                    cmd.ExecuteNonQuery();
                });
        }

        /// <summary>
        /// Finds every active subscription whose root is a direct child of objectGuid in
        /// ownHierarchyType, or an ancestor of such a child in subscriptionHierarchyType, and
        /// inserts the queue entry's event for each against the queue's own distribution record. It
        /// returns only the rows this call inserted, read from the MERGE OUTPUT; subscriptions that
        /// already had a matching row are absent from the list.
        /// </summary>
        public List<EventAssignmentDaoEntry> DeriveFromCurrentHierachyOfChildren(IScopedConnection connection, ulong queueEntryId, Guid objectGuid,
                                                                                 HierarchyType ownHierarchyType, HierarchyType subscriptionHierarchyType)
        {
            return ScopedCommand.Process(
                connection,
                cmd =>
                    {
                        // Children picks the direct children; HierarchyWalk starts from them and
                        // repeatedly adds each node's parent in the subscription hierarchy.
                        // Example: child C with parent P and grandparent R in that hierarchy gives
                        // C, P and R, and a subscription rooted at any of them qualifies.
                        // DistinctSubscriptions collapses subscriptions reached from several
                        // children, so each is merged once. A walk deeper than SQL Server's
                        // default recursion limit of 100 levels fails the statement.
                        cmd.CommandText =
                            @"
                    with Children (childGuid) as
                        (
                        select h.o_objguid
                            from rev_curr_hierarchy h 
                            where h.o_parentguid = @parentGuid and h.[o_hierarchytype] = @ownHierarchytype
                        ),
                    HierarchyWalk (parentGuid) as
                        (
                        select childGuid from Children 
                        union all
                        select h.o_parentguid
                            from HierarchyWalk w
                            join rev_curr_hierarchy h on w.parentGuid = h.o_objguid and h.[o_hierarchytype] = @subsHierarchytype
                        ),
                    DistinctSubscriptions (id) as
                        (
                        select distinct s.o_subscrid
                            from HierarchyWalk h
                            join rev_subscriber s on h.parentGuid = s.o_rootobjguid
                            where s.o_isactive = N'Y'
                        )
                    merge rev_event_assgnmt with (UPDLOCK) as target 
                    using (
                            select dq.[o_distrrecid], ds.id, N'N', dq.[o_revoper], dq.[o_sourcerecord], dq.[o_revseqno], dq.[o_revtime]
                            from DistinctSubscriptions ds
                            cross join rev_distr_queue dq
                            where dq.o_entryid = @queueEntryId
                            ) 
                        as source ([o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp])
                        on target.[o_distrrecid] = source.[o_distrrecid] and target.[o_sourcerecord] = source.[o_sourcerecord] and target.[o_subscrid] = source.[o_subscrid]
                    when not matched then 
                        insert ( [o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp] )
                        values ( source.[o_distrrecid], source.[o_subscrid], source.[o_ispublished], source.[o_eventorigin], source.[o_sourcerecord], source.[o_sourcerevision], source.[o_eventtimestamp])
                    output inserted.[o_eventid], inserted.[o_distrrecid], inserted.[o_subscrid], inserted.[o_ispublished], inserted.[o_eventorigin],
                           inserted.[o_sourcerecord], inserted.[o_sourcerevision], inserted.[o_eventtimestamp];
                        ";
                        var p = cmd.CreateParameter();
                        p.ParameterName = "@queueEntryId";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal(queueEntryId);
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@parentGuid";
                        p.DbType = DbType.Guid;
                        p.Direction = ParameterDirection.Input;
                        p.Value = objectGuid;
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@ownHierarchytype";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal((int) ownHierarchyType);
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@subsHierarchytype";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal((int) subscriptionHierarchyType);
                        cmd.Parameters.Add(p);

                        // Select reads the OUTPUT rows by column name through the factory, so the
                        // list holds exactly the newly inserted assignments and is empty when
                        // nothing was new.
                        return Select(cmd);
                    });
        }

        /// <summary>
        /// Reaches subscriptions in two stages: from each direct child of objectGuid it first
        /// climbs the inheritance hierarchy, then from every node on that path that also has a row
        /// of the subscription type it climbs the subscription hierarchy. Active subscriptions
        /// rooted on that second walk receive the queue entry's event against the queue's own
        /// distribution record, and the newly inserted rows are returned.
        /// </summary>
        public List<EventAssignmentDaoEntry> DeriveFromCurrentHierachyOfChildren(IScopedConnection connection, ulong queueEntryId, Guid objectGuid,
                                                                                 HierarchyType ownHierarchyType, HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType)
        {
            return ScopedCommand.Process(
                connection,
                cmd =>
                    {
                        // InherHierarchyWalk holds each child plus all its inheritance ancestors.
                        // The SubsHierarchyWalk anchor joins those nodes to rows of the
                        // subscription type, so a node without such a row is dropped and adds no
                        // ancestors. Example: child C inherits from T, and only T has a
                        // subscription-type row, with parent R; the second walk yields T and R but
                        // not C.
                        cmd.CommandText =
                            @"
                    with Children (childGuid) as
                        (
                        select h.o_objguid
                            from rev_curr_hierarchy h 
                            where h.o_parentguid = @parentGuid and h.[o_hierarchytype] = @ownHierarchytype
                        ),
                    InherHierarchyWalk (node) as
                        (
                        select childGuid from Children 
                        union all
                        select h.o_parentguid
                            from InherHierarchyWalk w
                            join rev_curr_hierarchy h on w.node = h.o_objguid and h.[o_hierarchytype] = @inherhierarchytype
                        ),
                    SubsHierarchyWalk (parentGuid) as
                        (
                        select h.o_objguid 
                            from InherHierarchyWalk ih
                            join rev_curr_hierarchy h on ih.node = h.o_objguid and h.[o_hierarchytype] = @subshierarchytype
                        union all
                        select h.o_parentguid
                            from SubsHierarchyWalk w
                            join rev_curr_hierarchy h on w.parentGuid = h.o_objguid and h.[o_hierarchytype] = @subshierarchytype
                        ),
                    DistinctSubscriptions (id) as
                        (
                        select distinct s.o_subscrid
                            from SubsHierarchyWalk h
                            join rev_subscriber s on h.parentGuid = s.o_rootobjguid
                            where s.o_isactive = N'Y'
                        )
                    merge rev_event_assgnmt with (UPDLOCK) as target 
                    using (
                            select dq.[o_distrrecid], ds.id, N'N', dq.[o_revoper], dq.[o_sourcerecord], dq.[o_revseqno], dq.[o_revtime]
                            from DistinctSubscriptions ds
                            cross join rev_distr_queue dq
                            where dq.o_entryid = @queueEntryId
                            ) 
                        as source ([o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp])
                        on target.[o_distrrecid] = source.[o_distrrecid] and target.[o_sourcerecord] = source.[o_sourcerecord] and target.[o_subscrid] = source.[o_subscrid]
                    when not matched then 
                        insert ( [o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp] )
                        values ( source.[o_distrrecid], source.[o_subscrid], source.[o_ispublished], source.[o_eventorigin], source.[o_sourcerecord], source.[o_sourcerevision], source.[o_eventtimestamp])
                    output inserted.[o_eventid], inserted.[o_distrrecid], inserted.[o_subscrid], inserted.[o_ispublished], inserted.[o_eventorigin],
                           inserted.[o_sourcerecord], inserted.[o_sourcerevision], inserted.[o_eventtimestamp];
                        ";
                        var p = cmd.CreateParameter();
                        p.ParameterName = "@queueEntryId";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal(queueEntryId);
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@parentGuid";
                        p.DbType = DbType.Guid;
                        p.Direction = ParameterDirection.Input;
                        p.Value = objectGuid;
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@ownHierarchytype";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal((int) ownHierarchyType);
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@subshierarchytype";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal((int) subHierarchyType);
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@inherhierarchytype";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal((int) inheritanceHierarchyType);
                        cmd.Parameters.Add(p);

                        return Select(cmd);
                    });
        }

        /// <summary>
        /// Same as the five-argument DeriveFromCurrentHierachyOfChildren, except that the starting
        /// set is every descendant of objectGuid in ownHierarchyType at any depth, not only its
        /// direct children. objectGuid itself is not in that set; subscriptions rooted on it count
        /// only when some descendant's upward walk passes through it.
        /// </summary>
        public List<EventAssignmentDaoEntry> DeriveFromCurrentHierachyOfDescendants(IScopedConnection connection, ulong queueEntryId, Guid objectGuid,
                                                                                    HierarchyType ownHierarchyType, HierarchyType subscriptionHierarchyType)
        {
            return ScopedCommand.Process(
                connection,
                cmd =>
                    {
                        // DescendantWalk seeds with the direct children and keeps adding the
                        // children of every node found, following o_parentguid downward;
                        // HierarchyWalk then climbs from every descendant in the subscription
                        // hierarchy. Example: O with child A and grandchild B gives descendants A
                        // and B, each walked upward, and ancestors they share are collapsed by
                        // DistinctSubscriptions.
                        cmd.CommandText =
                            @"
                    with DescendantWalk (childGuid) as
                        (
                        select h.o_objguid
                            from rev_curr_hierarchy h 
                            where h.o_parentguid = @parentGuid and h.[o_hierarchytype] = @ownHierarchytype
                        union all
                        select h.o_objguid
                            from DescendantWalk w
                            join rev_curr_hierarchy h on w.childGuid = h.o_parentguid and h.[o_hierarchytype] = @ownHierarchytype
                        ),
                    HierarchyWalk (parentGuid) as
                        (
                        select childGuid from DescendantWalk
                        union all
                        select h.o_parentguid
                            from HierarchyWalk w
                            join rev_curr_hierarchy h on w.parentGuid = h.o_objguid and h.[o_hierarchytype] = @subsHierarchytype
                        ),
                    DistinctSubscriptions (id) as
                        (
                        select distinct s.o_subscrid
                            from HierarchyWalk h
                            join rev_subscriber s on h.parentGuid = s.o_rootobjguid
                            where s.o_isactive = N'Y'
                        )
                    merge rev_event_assgnmt with (UPDLOCK) as target 
                    using (
                            select dq.[o_distrrecid], ds.id, N'N', dq.[o_revoper], dq.[o_sourcerecord], dq.[o_revseqno], dq.[o_revtime]
                            from DistinctSubscriptions ds
                            cross join rev_distr_queue dq
                            where dq.o_entryid = @queueEntryId
                            ) 
                        as source ([o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp])
                        on target.[o_distrrecid] = source.[o_distrrecid] and target.[o_sourcerecord] = source.[o_sourcerecord] and target.[o_subscrid] = source.[o_subscrid]
                    when not matched then 
                        insert ( [o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp] )
                        values ( source.[o_distrrecid], source.[o_subscrid], source.[o_ispublished], source.[o_eventorigin], source.[o_sourcerecord], source.[o_sourcerevision], source.[o_eventtimestamp])
                    output inserted.[o_eventid], inserted.[o_distrrecid], inserted.[o_subscrid], inserted.[o_ispublished], inserted.[o_eventorigin],
                           inserted.[o_sourcerecord], inserted.[o_sourcerevision], inserted.[o_eventtimestamp];
                        ";
                        var p = cmd.CreateParameter();
                        p.ParameterName = "@queueEntryId";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal(queueEntryId);
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@parentGuid";
                        p.DbType = DbType.Guid;
                        p.Direction = ParameterDirection.Input;
                        p.Value = objectGuid;
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@ownHierarchytype";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal((int) ownHierarchyType);
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@subsHierarchytype";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal((int) subscriptionHierarchyType);
                        cmd.Parameters.Add(p);

                        return Select(cmd);
                    });
        }

        /// <summary>
        /// Descendant form of the inheritance-aware variant: collects all descendants of objectGuid
        /// in ownHierarchyType, climbs the inheritance hierarchy from each, then climbs the
        /// subscription hierarchy from every visited node that has a subscription-type row, and
        /// merges the queue entry's event for each active subscription found. Returns only the
        /// newly inserted rows.
        /// </summary>
        public List<EventAssignmentDaoEntry> DeriveFromCurrentHierachyOfDescendants(IScopedConnection connection, ulong queueEntryId, Guid objectGuid,
                                                                                    HierarchyType ownHierarchyType, HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType)
        {
            return ScopedCommand.Process(
                connection,
                cmd =>
                    {
                        // The three recursive walks feed one another inside a single statement:
                        // DescendantWalk anchors InherHierarchyWalk, whose nodes anchor
                        // SubsHierarchyWalk. Union all keeps duplicate nodes along the way, so
                        // large subtrees multiply rows; only DistinctSubscriptions removes them,
                        // and the MERGE still sees each subscription once.
                        cmd.CommandText =
                            @"
                    with DescendantWalk (childGuid) as
                        (
                        select h.o_objguid
                            from rev_curr_hierarchy h 
                            where h.o_parentguid = @parentGuid and h.[o_hierarchytype] = @ownHierarchytype
                        union all
                        select h.o_objguid
                            from DescendantWalk w
                            join rev_curr_hierarchy h on w.childGuid = h.o_parentguid and h.[o_hierarchytype] = @ownHierarchytype
                        ),
                    InherHierarchyWalk (node) as
                        (
                        select childGuid from DescendantWalk
                        union all
                        select h.o_parentguid
                            from InherHierarchyWalk w
                            join rev_curr_hierarchy h on w.node = h.o_objguid and h.[o_hierarchytype] = @inherhierarchytype
                        ),
                    SubsHierarchyWalk (snode) as
                        (
                        select h.o_objguid 
                            from InherHierarchyWalk ih
                            join rev_curr_hierarchy h on ih.node = h.o_objguid and h.[o_hierarchytype] = @subshierarchytype
                        union all
                        select h.o_parentguid
                            from SubsHierarchyWalk w
                            join rev_curr_hierarchy h on w.snode = h.o_objguid and h.[o_hierarchytype] = @subshierarchytype
                        ),
                    DistinctSubscriptions (id) as
                        (
                        select distinct s.o_subscrid
                        from SubsHierarchyWalk hw 
                        join rev_subscriber s on hw.snode = s.o_rootobjguid
                        where s.o_isactive = N'Y'
                        )
                    merge rev_event_assgnmt with (UPDLOCK) as target 
                    using (
                            select dq.[o_distrrecid], ds.id, N'N', dq.[o_revoper], dq.[o_sourcerecord], dq.[o_revseqno], dq.[o_revtime]
                            from DistinctSubscriptions ds
                            cross join rev_distr_queue dq
                            where dq.o_entryid = @queueEntryId
                            ) 
                        as source ([o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp])
                        on target.[o_distrrecid] = source.[o_distrrecid] and target.[o_sourcerecord] = source.[o_sourcerecord] and target.[o_subscrid] = source.[o_subscrid]
                    when not matched then 
                        insert ( [o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp] )
                        values ( source.[o_distrrecid], source.[o_subscrid], source.[o_ispublished], source.[o_eventorigin], source.[o_sourcerecord], source.[o_sourcerevision], source.[o_eventtimestamp])
                    output inserted.[o_eventid], inserted.[o_distrrecid], inserted.[o_subscrid], inserted.[o_ispublished], inserted.[o_eventorigin],
                           inserted.[o_sourcerecord], inserted.[o_sourcerevision], inserted.[o_eventtimestamp];
                        ";
                        var p = cmd.CreateParameter();
                        p.ParameterName = "@queueEntryId";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal(queueEntryId);
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@parentGuid";
                        p.DbType = DbType.Guid;
                        p.Direction = ParameterDirection.Input;
                        p.Value = objectGuid;
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@ownHierarchytype";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal((int) ownHierarchyType);
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@subshierarchytype";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal((int) subHierarchyType);
                        cmd.Parameters.Add(p);

                        p = cmd.CreateParameter();
                        p.ParameterName = "@inherhierarchytype";
                        p.Direction = ParameterDirection.Input;
                        p.Value = new decimal((int) inheritanceHierarchyType);
                        cmd.Parameters.Add(p);

                        return Select(cmd);
                    });
        }

        /// <summary>
        /// Inserts the queue entry's event, against the queue's own distribution record, for every
        /// active subscription rooted at parentGuid or at any of its ancestors in hierarchyType.
        /// Unlike the Children and Descendants variants the walk starts at parentGuid itself, and
        /// nothing is returned.
        /// </summary>
        public void DeriveFromCurrentHierachy(IScopedConnection connection, ulong queueEntryId, Guid parentGuid, HierarchyType hierarchyType)
        {
            ScopedCommand.Process(
                connection,
                cmd =>
                {
                    // Before SQL Server 2008 you need to use (rowlock), but that is NOT valid on SQL SERVER 2008, 
                    // where you need to use (rowlockx, holdlock) hint instead.
                    // So we are using UPDLOCK in order to keep all identical queries. See:
                    //      http://social.msdn.microsoft.com/Forums/en/transactsql/thread/ac3cf85a-9dd5-461c-879b-e5ac9c6bef78
                    cmd.CommandText =
                            @"
                    with HierarchyWalk (parentGuid) as
                        (
                        select @parentGuid
                        union all
                        select h.o_parentguid
                            from HierarchyWalk w
                            join rev_curr_hierarchy h on w.parentGuid = h.o_objguid and h.[o_hierarchytype] = @hierarchytype
                        ),
                    DistinctSubscriptions (id) as
                        (
                        select distinct s.o_subscrid
                            from HierarchyWalk h
                            join rev_subscriber s on h.parentGuid = s.o_rootobjguid
                            where s.o_isactive = N'Y'
                        )
                    merge rev_event_assgnmt with (UPDLOCK) as target 
                    using (
                            select dq.[o_distrrecid], ds.id, N'N', dq.[o_revoper], dq.[o_sourcerecord], dq.[o_revseqno], dq.[o_revtime]
                            from DistinctSubscriptions ds
                            cross join rev_distr_queue dq
                            where dq.o_entryid = @queueEntryId
                            ) 
                        as source ([o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp])
                        on target.[o_distrrecid] = source.[o_distrrecid] and target.[o_sourcerecord] = source.[o_sourcerecord] and target.[o_subscrid] = source.[o_subscrid]
                    when not matched then 
                        insert ( [o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp] )
                        values ( source.[o_distrrecid], source.[o_subscrid], source.[o_ispublished], source.[o_eventorigin], source.[o_sourcerecord], source.[o_sourcerevision], source.[o_eventtimestamp]);
                        ";
                    
                    // Example: parentGuid P with parent R in hierarchyType, S1 rooted at P and S2
                    // at R, gives two candidates; either one that already holds a row for this
                    // distribution record and source record is skipped by the MERGE.
                    var p = cmd.CreateParameter();
                    p.ParameterName = "@queueEntryId";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal(queueEntryId);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@parentGuid";
                    p.DbType = DbType.Guid;
                    p.Direction = ParameterDirection.Input;
                    p.Value = parentGuid;
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@hierarchytype";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal((int) hierarchyType);
                    cmd.Parameters.Add(p);

                    cmd.ExecuteNonQuery();
                });
        }

        // only subscriptions for objects above the inheritance hierarchy are considered
        public void DeriveFromCurrentHierachy(IScopedConnection connection, ulong queueEntryId, Guid parentGuid, HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType)
        {
            // From parentGuid it climbs the inheritance hierarchy, then from each visited node
            // that has a subscription-type row it climbs the subscription hierarchy, merging the
            // queue entry's event for every active subscription rooted on that second walk.
            // Because the inheritance walk starts at parentGuid itself, a subscription-type row of
            // parentGuid brings in subscriptions on it and its subscription ancestors too.
            ScopedCommand.Process(
                connection,
                cmd =>
                {
                    // Before SQL Server 2008 you need to use (rowlock), but that is NOT valid on SQL SERVER 2008, 
                    // where you need to use (rowlockx, holdlock) hint instead.
                    // So we are using UPDLOCK in order to keep all identical queries. See:
                    //      http://social.msdn.microsoft.com/Forums/en/transactsql/thread/ac3cf85a-9dd5-461c-879b-e5ac9c6bef78
                    cmd.CommandText =
                            @"
                    with 
                    InherHierarchyWalk (node) as
                        (
                        select @parentGuid
                        union all
                        select h.o_parentguid
                            from InherHierarchyWalk w
                            join rev_curr_hierarchy h on w.node = h.o_objguid and h.[o_hierarchytype] = @inherhierarchytype
                        ),
                    SubsHierarchyWalk (snode) as
                        (
                        select h.o_objguid 
                            from InherHierarchyWalk ih
                            join rev_curr_hierarchy h on ih.node = h.o_objguid and h.[o_hierarchytype] = @subshierarchytype
                        union all
                        select h.o_parentguid
                            from SubsHierarchyWalk w
                            join rev_curr_hierarchy h on w.snode = h.o_objguid and h.[o_hierarchytype] = @subshierarchytype
                        ),
                    DistinctSubscriptions (id) as
                        (
                        select distinct s.o_subscrid
                        from SubsHierarchyWalk hw 
                        join rev_subscriber s on hw.snode = s.o_rootobjguid
                        where s.o_isactive = N'Y'
                        )
                    merge rev_event_assgnmt with (UPDLOCK) as target 
                    using (
                            select dq.[o_distrrecid], ds.id, N'N', dq.[o_revoper], dq.[o_sourcerecord], dq.[o_revseqno], dq.[o_revtime]
                            from DistinctSubscriptions ds
                            cross join rev_distr_queue dq
                            where dq.o_entryid = @queueEntryId
                            ) 
                        as source ([o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp])
                        on target.[o_distrrecid] = source.[o_distrrecid] and target.[o_sourcerecord] = source.[o_sourcerecord] and target.[o_subscrid] = source.[o_subscrid]
                    when not matched then 
                        insert ( [o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp] )
                        values ( source.[o_distrrecid], source.[o_subscrid], source.[o_ispublished], source.[o_eventorigin], source.[o_sourcerecord], source.[o_sourcerevision], source.[o_eventtimestamp]);
                        ";

                    var p = cmd.CreateParameter();
                    p.ParameterName = "@queueEntryId";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal(queueEntryId);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@parentGuid";
                    p.DbType = DbType.Guid;
                    p.Direction = ParameterDirection.Input;
                    p.Value = parentGuid;
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@subshierarchytype";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal((int)subHierarchyType);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@inherhierarchytype";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal((int)inheritanceHierarchyType);
                    cmd.Parameters.Add(p);

                    cmd.ExecuteNonQuery();
                });
        }

        /// <summary>
        /// Handles objectGuid moving from oldParentGuid to newParentGuid within hierarchyType: it
        /// picks the active subscriptions that see the object both before and after the move, plus
        /// those rooted at objectGuid itself, and records the queue entry's event for them with
        /// source record 0 in place of the queue's source record. Subscriptions reached from only
        /// one of the two parent paths are left out.
        /// </summary>
        public void DeriveFromUnaffectedCurrentHierachy(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType hierarchyType, Guid oldParentGuid, Guid newParentGuid)
        {
            // The walk anchors are the rows of the old and new parent in hierarchyType; a parent
            // with no such row adds no nodes, so every subscription on the other path then scores
            // plus or minus 2 and is excluded.
            ScopedCommand.Process(
                connection,
                cmd =>
                {
                    // Before SQL Server 2008 you need to use (rowlock), but that is NOT valid on SQL SERVER 2008, 
                    // where you need to use (rowlockx, holdlock) hint instead.
                    // So we are using UPDLOCK in order to keep all identical queries. See:
                    //      http://social.msdn.microsoft.com/Forums/en/transactsql/thread/ac3cf85a-9dd5-461c-879b-e5ac9c6bef78
                    cmd.CommandText =
                            @"
                    with 
                    HierarchyWalk (node, bal) as
                        (
                        select h.o_objguid, -1
                            from rev_curr_hierarchy h
                            where h.[o_hierarchytype] = @hierarchytype and h.o_objguid = @oldparentguid
                        union all
                        select h.o_objguid, +1
                            from rev_curr_hierarchy h
                            where h.[o_hierarchytype] = @hierarchytype and h.o_objguid = @newparentguid
                        union all
                        select h.o_parentguid, w.bal
                            from HierarchyWalk w
                            join rev_curr_hierarchy h on w.node = h.o_objguid and h.[o_hierarchytype] = @hierarchytype
                        ),
                    PlusMinusSubscriptions (id, bal) as
                        (
                        select s.o_subscrid, hw.bal
                        from HierarchyWalk hw 
                        join rev_subscriber s on hw.node = s.o_rootobjguid
                        where s.o_isactive = N'Y'
                        ),
                    OwnSubscriptions (id, bal) as
                        (
                        select s.o_subscrid, 0
                        from rev_subscriber s
                        where s.o_rootobjguid=@objectguid
                        and s.o_isactive = N'Y'
                        ),
                    AllSubscriptions (id, bal, own) as
                        (
                        select id, bal, 0 from PlusMinusSubscriptions
                        union all 
                        select id, bal, 1 from OwnSubscriptions
                        ),
                    UnaffectedSubscriptions (id) as
                        (
                        select id from AllSubscriptions
                        group by id
                        having max(bal) + min(bal) = 0 or max(own) = 1
                        )
                    merge rev_event_assgnmt with (UPDLOCK) as target 
                    using (
                            select dq.[o_distrrecid], ds.id, N'N', dq.[o_revoper], 0, dq.[o_revseqno], dq.[o_revtime]
                            from UnaffectedSubscriptions ds
                            cross join rev_distr_queue dq
                            where dq.o_entryid = @queueEntryId
                            ) 
                        as source ([o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp])
                        on target.[o_distrrecid] = source.[o_distrrecid] and target.[o_sourcerecord] = source.[o_sourcerecord] and target.[o_subscrid] = source.[o_subscrid]
                    when not matched then 
                        insert ( [o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp] )
                        values ( source.[o_distrrecid], source.[o_subscrid], source.[o_ispublished], source.[o_eventorigin], source.[o_sourcerecord], source.[o_sourcerevision], source.[o_eventtimestamp]);
                        ";

                    // Nodes on the old parent's path carry bal -1 and those on the new parent's
                    // path +1. Per subscription, max(bal)+min(bal) is 0 only when it is reached
                    // from both paths, -2 from only the old one, +2 from only the new one.
                    // Example: A and B both under root R; moving from A to B scores R's
                    // subscription 0 and keeps it, while A's scores -2 and is dropped. own = 1
                    // keeps subscriptions rooted at objectGuid whatever their bal.
                    var p = cmd.CreateParameter();
                    p.ParameterName = "@queueEntryId";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal(queueEntryId);
                    cmd.Parameters.Add(p);

                    // objectGuid is used only by the own-subscription branch; the two parent walks
                    // never include the object itself.
                    p = cmd.CreateParameter();
                    p.ParameterName = "@objectguid";
                    p.DbType = DbType.Guid;
                    p.Direction = ParameterDirection.Input;
                    p.Value = objectGuid;
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@hierarchytype";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal((int)hierarchyType);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@newparentguid";
                    p.DbType = DbType.Guid;
                    p.Direction = ParameterDirection.Input;
                    p.Value = newParentGuid;
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@oldparentguid";
                    p.DbType = DbType.Guid;
                    p.Direction = ParameterDirection.Input;
                    p.Value = oldParentGuid;
                    cmd.Parameters.Add(p);

                    cmd.ExecuteNonQuery();
                });
        }

        /// <summary>
        /// Inheritance-aware move check: old and new parents are walked up the inheritance
        /// hierarchy with bal -1 and +1, each visited node with a subscription-type row is walked
        /// up the subscription hierarchy keeping its bal, and the same max+min rule keeps
        /// subscriptions seen from both sides. Own subscriptions here are those rooted at
        /// objectGuid or at any of its subscription-hierarchy ancestors, and they are always kept.
        /// </summary>
        public void DeriveFromUnaffectedCurrentHierachy(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType, Guid oldParentGuid, Guid newParentGuid)
        {
            // NodeSubscriptions uses distinct over (id, bal), so a subscription reached many times
            // on one side still has a single bal, while one reached from both sides keeps a -1 and
            // a +1 row. OwnSubsHierarchyWalk needs objectGuid to have a subscription-type row;
            // without one it yields nothing and no subscription is kept for being the object's
            // own. Old and new parents likewise need an inheritance-type row to start their walks.
            ScopedCommand.Process(
                connection,
                cmd =>
                {
                    // Before SQL Server 2008 you need to use (rowlock), but that is NOT valid on SQL SERVER 2008, 
                    // where you need to use (rowlockx, holdlock) hint instead.
                    // So we are using UPDLOCK in order to keep all identical queries. See:
                    //      http://social.msdn.microsoft.com/Forums/en/transactsql/thread/ac3cf85a-9dd5-461c-879b-e5ac9c6bef78
                    cmd.CommandText =
                            @"
                    with 
                    InherHierarchyWalk (node, bal) as
                        (
                        select h.o_objguid, -1
                            from rev_curr_hierarchy h where h.o_objguid = @oldparentguid and h.[o_hierarchytype] = @inherhierarchytype
                        union all
                        select h.o_objguid, +1
                            from rev_curr_hierarchy h where h.o_objguid = @newparentguid and h.[o_hierarchytype] = @inherhierarchytype
                        union all
                        select h.o_parentguid, w.bal
                            from InherHierarchyWalk w
                            join rev_curr_hierarchy h on w.node = h.o_objguid and h.[o_hierarchytype] = @inherhierarchytype
                        ),
                    SubsHierarchyWalk (snode, bal) as
                        (
                        select sh.o_objguid, ih.bal
                            from InherHierarchyWalk ih
                            join rev_curr_hierarchy sh on ih.node = sh.o_objguid and sh.[o_hierarchytype] = @subshierarchytype
                        union all
                        select h.o_parentguid, w.bal
                            from SubsHierarchyWalk w
                            join rev_curr_hierarchy h on w.snode = h.o_objguid and h.[o_hierarchytype] = @subshierarchytype
                        ),
                    OwnSubsHierarchyWalk (snode) as
                        (
                        select sh.o_objguid
                            from rev_curr_hierarchy sh 
                            where sh.o_objguid = @objectguid and sh.[o_hierarchytype] = @subshierarchytype
                        union all
                        select h.o_parentguid
                            from OwnSubsHierarchyWalk w
                            join rev_curr_hierarchy h on w.snode = h.o_objguid and h.[o_hierarchytype] = @subshierarchytype
                        ),
                    NodeSubscriptions (id, bal) as
                        (
                        select distinct s.o_subscrid, hw.bal
                        from SubsHierarchyWalk hw 
                        join rev_subscriber s on hw.snode = s.o_rootobjguid
                        where s.o_isactive = N'Y'
                        ),
                    OwnSubscriptions (id, bal) as
                        (
                        select s.o_subscrid, 0
                        from OwnSubsHierarchyWalk hw
                        join rev_subscriber s on hw.snode = s.o_rootobjguid
                        where s.o_isactive = N'Y'
                        ),
                    AllSubscriptions (id, bal, own) as
                        (
                        select id, bal, 0 from NodeSubscriptions
                        union all 
                        select id, bal, 1 from OwnSubscriptions
                        ),
                    UnaffectedSubscriptions (id) as
                        (
                        select id from AllSubscriptions
                        group by id
                        having max(bal) + min(bal) = 0 or max(own) = 1
                        )
                    merge rev_event_assgnmt with (UPDLOCK) as target 
                    using (
                            select dq.[o_distrrecid], ds.id, N'N', dq.[o_revoper], 0, dq.[o_revseqno], dq.[o_revtime]
                            from UnaffectedSubscriptions ds
                            cross join rev_distr_queue dq
                            where dq.o_entryid = @queueEntryId
                            ) 
                        as source ([o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp])
                        on target.[o_distrrecid] = source.[o_distrrecid] and target.[o_sourcerecord] = source.[o_sourcerecord] and target.[o_subscrid] = source.[o_subscrid]
                    when not matched then 
                        insert ( [o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp] )
                        values ( source.[o_distrrecid], source.[o_subscrid], source.[o_ispublished], source.[o_eventorigin], source.[o_sourcerecord], source.[o_sourcerevision], source.[o_eventtimestamp]);
                        ";

                    var p = cmd.CreateParameter();
                    p.ParameterName = "@queueEntryId";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal(queueEntryId);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@objectguid";
                    p.DbType = DbType.Guid;
                    p.Direction = ParameterDirection.Input;
                    p.Value = objectGuid;
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@subshierarchytype";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal((int)subHierarchyType);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@inherhierarchytype";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal((int)inheritanceHierarchyType);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@newparentguid";
                    p.DbType = DbType.Guid;
                    p.Direction = ParameterDirection.Input;
                    p.Value = newParentGuid;
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@oldparentguid";
                    p.DbType = DbType.Guid;
                    p.Direction = ParameterDirection.Input;
                    p.Value = oldParentGuid;
                    cmd.Parameters.Add(p);

                    cmd.ExecuteNonQuery();
                });
        }

        // only subscriptions for objects above the inheritance hierarchy are considered
        public void DeriveFromUnaffectedCurrentHierachy(IScopedConnection connection, ulong queueEntryId, HierarchyType subHierarchyType, bool gotLinked, Guid linkParentGuid, HierarchyType inheritanceHierarchyType, Guid oldParentGuid, Guid newParentGuid)
        {
            // Old and new parents are taken as given, even without inheritance rows of their own,
            // and climbed with modes -1 and +1; the link parent, if it has a subscription-type
            // row, adds a third subscription walk whose mode is +1 when gotLinked is true and -1
            // otherwise. A subscription is kept only when max(mode)+min(mode) over all its paths
            // is 0; this form has no separate rule for the object's own subscriptions.
            ScopedCommand.Process(
                connection,
                cmd =>
                {
                    // Before SQL Server 2008 you need to use (rowlock), but that is NOT valid on SQL SERVER 2008, 
                    // where you need to use (rowlockx, holdlock) hint instead.
                    // So we are using UPDLOCK in order to keep all identical queries. See:
                    //      http://social.msdn.microsoft.com/Forums/en/transactsql/thread/ac3cf85a-9dd5-461c-879b-e5ac9c6bef78
                    cmd.CommandText =
                            @"
                    with 
                    InherHierarchyWalk (node, mode) as
                        (
                        select @oldparentguid, -1
                        union all
                        select @newparentguid, 1
                        union all
                        select h.o_parentguid, w.mode
                            from InherHierarchyWalk w
                            join rev_curr_hierarchy h on w.node = h.o_objguid and h.[o_hierarchytype] = @inherhierarchytype
                        ),
                    SubsHierarchyWalk (snode, mode) as
                        (
                        select sh.o_objguid, ih.mode
                            from InherHierarchyWalk ih
                            join rev_curr_hierarchy sh on ih.node = sh.o_objguid and sh.[o_hierarchytype] = @subshierarchytype
                        union all
                        select sh.o_objguid, @lnkmode
                            from rev_curr_hierarchy sh 
                            where sh.o_objguid = @linkparentguid and sh.[o_hierarchytype] = @subshierarchytype
                        union all
                        select h.o_parentguid, w.mode
                            from SubsHierarchyWalk w
                            join rev_curr_hierarchy h on w.snode = h.o_objguid and h.[o_hierarchytype] = @subshierarchytype
                        ),
                    AllSubscriptions (id, bal) as
                        (
                        select s.o_subscrid, max(hw.mode) + min(hw.mode)
                        from SubsHierarchyWalk hw 
                        join rev_subscriber s on hw.snode = s.o_rootobjguid
                        where s.o_isactive = N'Y'
                        group by s.o_subscrid
                        ),
                    UnaffectedSubscriptions (id) as
                        (
                        select id from AllSubscriptions
                        where bal = 0
                        )
                    merge rev_event_assgnmt with (UPDLOCK) as target 
                    using (
                            select dq.[o_distrrecid], ds.id, N'N', dq.[o_revoper], 0, dq.[o_revseqno], dq.[o_revtime]
                            from UnaffectedSubscriptions ds
                            cross join rev_distr_queue dq
                            where dq.o_entryid = @queueEntryId
                            ) 
                        as source ([o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp])
                        on target.[o_distrrecid] = source.[o_distrrecid] and target.[o_sourcerecord] = source.[o_sourcerecord] and target.[o_subscrid] = source.[o_subscrid]
                    when not matched then 
                        insert ( [o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp] )
                        values ( source.[o_distrrecid], source.[o_subscrid], source.[o_ispublished], source.[o_eventorigin], source.[o_sourcerecord], source.[o_sourcerevision], source.[o_eventtimestamp]);
                        ";

                    var p = cmd.CreateParameter();
                    p.ParameterName = "@queueEntryId";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal(queueEntryId);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@subshierarchytype";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal((int)subHierarchyType);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@inherhierarchytype";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal((int)inheritanceHierarchyType);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@newparentguid";
                    p.DbType = DbType.Guid;
                    p.Direction = ParameterDirection.Input;
                    p.Value = newParentGuid;
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@oldparentguid";
                    p.DbType = DbType.Guid;
                    p.Direction = ParameterDirection.Input;
                    p.Value = oldParentGuid;
                    cmd.Parameters.Add(p);

                    // linkParentGuid matters only if it has a row of the subscription type;
                    // otherwise the link branch adds nothing and the old and new parent paths
                    // alone decide.
                    p = cmd.CreateParameter();
                    p.ParameterName = "@linkparentguid";
                    p.DbType = DbType.Guid;
                    p.Direction = ParameterDirection.Input;
                    p.Value = linkParentGuid;
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@lnkmode";
                    p.DbType = DbType.Int32;
                    p.Direction = ParameterDirection.Input;
                    // Example with gotLinked true: a subscription reached from the old parent (-1)
                    // and from the link parent (+1) scores 0 and is kept; one reached from the new
                    // parent and the link parent scores 2 and is dropped, as is one reached only
                    // from the old parent (-2). The mode is a plain Int32 because it is compared
                    // with the literal modes in the batch, not with a numeric column.
                    p.Value = gotLinked ? +1 : -1;
                    cmd.Parameters.Add(p);

                    cmd.ExecuteNonQuery();
                });
        }

        /// <summary>
        /// Records the queue entry's event, with source record 0, for every active subscription
        /// reached by climbing the inheritance hierarchy from objectGuid's parent and then the
        /// subscription hierarchy from each visited node with a subscription-type row. The
        /// inheritance anchor is the object's o_parentguid, so objectGuid itself is not a start
        /// node; if objectGuid has no row of the inheritance type, nothing is inserted.
        /// </summary>
        public void DeriveFromUnaffectedCurrentHierachyWhenLnkChanges(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType)
        {
            ScopedCommand.Process(
                connection,
                cmd =>
                {
                    // Before SQL Server 2008 you need to use (rowlock), but that is NOT valid on SQL SERVER 2008, 
                    // where you need to use (rowlockx, holdlock) hint instead.
                    // So we are using UPDLOCK in order to keep all identical queries. See:
                    //      http://social.msdn.microsoft.com/Forums/en/transactsql/thread/ac3cf85a-9dd5-461c-879b-e5ac9c6bef78
                    cmd.CommandText =
                            @"
                    with 
                    InherHierarchyWalk (node) as
                        (
                        select h.o_parentguid
                            from rev_curr_hierarchy h 
                            where h.o_objguid = @objectguid and h.[o_hierarchytype] = @inherhierarchytype
                        union all
                        select h.o_parentguid
                            from InherHierarchyWalk w
                            join rev_curr_hierarchy h on w.node = h.o_objguid and h.[o_hierarchytype] = @inherhierarchytype
                        ),
                    SubsHierarchyWalk (snode) as
                        (
                        select sh.o_objguid
                            from InherHierarchyWalk ih
                            join rev_curr_hierarchy sh on ih.node = sh.o_objguid and sh.[o_hierarchytype] = @subshierarchytype
                        union all
                        select h.o_parentguid
                            from SubsHierarchyWalk w
                            join rev_curr_hierarchy h on w.snode = h.o_objguid and h.[o_hierarchytype] = @subshierarchytype
                        ),
                    UnaffectedSubscriptions (id) as
                        (
                        select distinct s.o_subscrid
                        from SubsHierarchyWalk hw 
                        join rev_subscriber s on hw.snode = s.o_rootobjguid
                        where s.o_isactive = N'Y'
                        )
                    merge rev_event_assgnmt with (UPDLOCK) as target 
                    using (
                            select dq.[o_distrrecid], ds.id, N'N', dq.[o_revoper], 0, dq.[o_revseqno], dq.[o_revtime]
                            from UnaffectedSubscriptions ds
                            cross join rev_distr_queue dq
                            where dq.o_entryid = @queueEntryId
                            ) 
                        as source ([o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp])
                        on target.[o_distrrecid] = source.[o_distrrecid] and target.[o_sourcerecord] = source.[o_sourcerecord] and target.[o_subscrid] = source.[o_subscrid]
                    when not matched then 
                        insert ( [o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp] )
                        values ( source.[o_distrrecid], source.[o_subscrid], source.[o_ispublished], source.[o_eventorigin], source.[o_sourcerecord], source.[o_sourcerevision], source.[o_eventtimestamp]);
                        ";

                    var p = cmd.CreateParameter();
                    p.ParameterName = "@queueEntryId";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal(queueEntryId);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@objectguid";
                    p.DbType = DbType.Guid;
                    p.Direction = ParameterDirection.Input;
                    p.Value = objectGuid;
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@subshierarchytype";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal((int)subHierarchyType);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@inherhierarchytype";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal((int)inheritanceHierarchyType);
                    cmd.Parameters.Add(p);

                    cmd.ExecuteNonQuery();
                });
        }

        public bool SetPublished(IScopedConnection connection, ulong eventId)
        {
            return ScopedCommand.Process(
                connection,
                cmd =>
                {
                    // The set statement must directly follow the update, because @@ROWCOUNT
                    // reflects only the statement just before it.
                    cmd.CommandText = 
                    @"
                    update rev_event_assgnmt 
                    set [o_ispublished] = 'Y'
                    where [o_eventid] = @entryid and [o_ispublished] <> N'Y';
                    set @wasDone = case when @@ROWCOUNT = 1 then N'Y' else N'N' end;"; 

                    var p = cmd.CreateParameter();
                    p.ParameterName = "@entryid";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal(eventId);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@wasDone";
                    p.DbType = DbType.String;
                    p.Size = 2;
                    // Output parameter of size 2 that receives 'Y' or 'N' from the batch.
                    p.Direction = ParameterDirection.Output;
                    cmd.Parameters.Add(p);

                    // Output parameter values are available only after ExecuteNonQuery has
                    // returned.
                    cmd.ExecuteNonQuery();

                    // p now refers to the @wasDone parameter; anything other than a 'Y' string,
                    // including DBNull, gives false.
                    return string.Equals(p.Value as string, "Y", StringComparison.InvariantCultureIgnoreCase);
                });
        }

        /// <summary>
        /// Returns up to maxRecords unpublished assignments of one subscription, oldest revision
        /// first, then by event id. maxRecords goes into the text as TOP n; being a uint it formats
        /// as plain digits, and 0 yields an empty list. Rows stay unpublished until SetPublished is
        /// called, so calling again first may return the same rows.
        /// </summary>
        public List<EventAssignmentDaoEntry> SelectUnpublishedAssignments(IScopedConnection connection, ulong subscriptionId, uint maxRecords)
        {
            return ScopedCommand.Process(
                connection,
                cmd =>
                {
                    // NB: the ordering by "a.o_sourcerevision" is crucial - this is used when the Publish plugin is reading V3 file for the last time 
                    // and it must reprocess all revisions for an objects that were not reported at once.
                    var topCnt = string.Format(@"
                    select top {0} [o_eventid], [o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin],
                           [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp]
                    from rev_event_assgnmt a
                    where a.[o_ispublished] = 'N' 
                    and a.[o_subscrid] = @subscrId
                    order by a.[o_sourcerevision] asc, [o_eventid] asc", maxRecords);
                    // Only the count is formatted into the text; the subscription id stays a bound
                    // parameter.
                    cmd.CommandText = topCnt;
                    var p = cmd.CreateParameter();
                    p.ParameterName = "@subscrId";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal(subscriptionId);
                    cmd.Parameters.Add(p);

                    return Select(cmd);
                });
        }

        /// <summary>
        /// Active subscriptions rooted at donorObjGuid or its ancestors in hierarchyType each get a
        /// row on the acceptor's o_distrrecid, with origin ReferencedFromObject, source record 0,
        /// and revision and timestamp taken from the queue entry. Returns only the rows this call
        /// inserted.
        /// </summary>
        public List<EventAssignmentDaoEntry> IntroduceReferencedObjectToDonorSubscriptions(IScopedConnection connection, ulong queueEntryId, HierarchyType hierarchyType, Guid donorObjGuid, HierarchyType acceptorHierarchy, Guid acceptorObjGuid)
        {
            return ScopedCommand.Process(
                connection,
                cmd =>
                {
                    // Acceptor uses top 1 without order by, so if the acceptor has several rows of
                    // acceptorHierarchy an arbitrary one supplies the distribution record; if it
                    // has none, the cross join is empty and nothing is inserted or returned.
                    cmd.CommandText =
                        @"
                    with HierarchyWalk (parentGuid) as
                        (
                        select @donorguid
                        union all
                        select h.o_parentguid
                            from HierarchyWalk w
                            join rev_curr_hierarchy h on w.parentGuid = h.o_objguid and h.[o_hierarchytype] = @hierarchytype
                        ),
                    DistinctSubscriptions (id) as
                        (
                        select distinct s.o_subscrid
                            from HierarchyWalk h
                            join rev_subscriber s on h.parentGuid = s.o_rootobjguid 
                            where s.o_isactive = N'Y'
                        ),
                    Acceptor (o_distrrecid) as
                        (
                        select top 1 ah.[o_distrrecid]
                        from rev_curr_hierarchy ah
                        where ah.o_objguid= @acceptorguid
                            and ah.[o_hierarchytype] = @acceptorhierarchy
                        )
                    merge rev_event_assgnmt with (UPDLOCK) as target 
                    using (
                            select ac.o_distrrecid, ds.id, N'N', @revoper, 0, dq.[o_revseqno], dq.[o_revtime]
                            from DistinctSubscriptions ds
                            cross join Acceptor ac
                            cross join rev_distr_queue dq
                            where dq.o_entryid = @queueEntryId
                            ) 
                        as source ([o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp])
                        on target.[o_distrrecid] = source.[o_distrrecid] and target.[o_sourcerecord] = source.[o_sourcerecord] and target.[o_subscrid] = source.[o_subscrid]
                    when not matched then 
                        insert ( [o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp] )
                        values ( source.[o_distrrecid], source.[o_subscrid], source.[o_ispublished], source.[o_eventorigin], source.[o_sourcerecord], source.[o_sourcerevision], source.[o_eventtimestamp])
                    output inserted.[o_eventid], inserted.[o_distrrecid], inserted.[o_subscrid], inserted.[o_ispublished], inserted.[o_eventorigin],
                           inserted.[o_sourcerecord], inserted.[o_sourcerevision], inserted.[o_eventtimestamp];
                    ";

                    var p = cmd.CreateParameter();
                    p.ParameterName = "@queueEntryId";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal(queueEntryId);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@revoper";
                    p.DbType = DbType.String;
                    p.Direction = ParameterDirection.Input;
                    // The origin is fixed to ReferencedFromObject rather than copied from the
                    // queue entry's o_revoper as the Derive methods do.
                    p.Value = RevisionRecordOrigin.ReferencedFromObject.ToDbString();
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@acceptorhierarchy";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal((int)acceptorHierarchy);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@hierarchytype";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal((int)hierarchyType);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@donorguid";
                    p.DbType = DbType.Guid;
                    p.Direction = ParameterDirection.Input;
                    p.Value = donorObjGuid;
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@acceptorguid";
                    p.DbType = DbType.Guid;
                    p.Direction = ParameterDirection.Input;
                    p.Value = acceptorObjGuid;
                    cmd.Parameters.Add(p);

                    // Parameters are bound by name, so the order they are added in does not matter
                    // to the batch.
                    return Select(cmd);
                });
        }

        /// <summary>
        /// From donorObjGuid it climbs the inheritance hierarchy, then the subscription hierarchy
        /// from each visited node that has a subscription-type row, and gives every active
        /// subscription found a ReferencedFromObject row on the acceptor's distribution record. The
        /// Acceptor lookup and the returned list behave as in the other overload.
        /// </summary>
        public List<EventAssignmentDaoEntry> IntroduceReferencedObjectToDonorSubscriptions(IScopedConnection connection, ulong queueEntryId, HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType, Guid donorObjGuid, HierarchyType acceptorHierarchy, Guid acceptorObjGuid)
        {
            return ScopedCommand.Process(
                connection,
                cmd =>
                {
                    // donorObjGuid anchors the inheritance walk even without a row of that type;
                    // it adds subscriptions only when it or one of its inheritance ancestors also
                    // has a subscription-type row.
                    cmd.CommandText =
                        @"
                    with 
                    InherHierarchyWalk (node) as
                        (
                        select @donorguid
                        union all
                        select h.o_parentguid
                            from InherHierarchyWalk w
                            join rev_curr_hierarchy h on w.node = h.o_objguid and h.[o_hierarchytype] = @inherhierarchytype
                        ),
                    SubsHierarchyWalk (snode) as
                        (
                        select h.o_objguid 
                            from InherHierarchyWalk ih
                            join rev_curr_hierarchy h on ih.node = h.o_objguid and h.[o_hierarchytype] = @subshierarchytype
                        union all
                        select h.o_parentguid
                            from SubsHierarchyWalk w
                            join rev_curr_hierarchy h on w.snode = h.o_objguid and h.[o_hierarchytype] = @subshierarchytype
                        ),
                    DistinctSubscriptions (id) as
                        (
                        select distinct s.o_subscrid
                        from SubsHierarchyWalk hw 
                        join rev_subscriber s on hw.snode = s.o_rootobjguid
                        where s.o_isactive = N'Y'
                        ),
                    Acceptor (o_distrrecid) as
                        (
                        select top 1 ah.[o_distrrecid]
                        from rev_curr_hierarchy ah
                        where ah.o_objguid= @acceptorguid
                            and ah.[o_hierarchytype] = @acceptorhierarchy
                        )
                    merge rev_event_assgnmt with (UPDLOCK) as target 
                    using (
                            select ac.o_distrrecid, ds.id, N'N', @revoper, 0, dq.[o_revseqno], dq.[o_revtime]
                            from DistinctSubscriptions ds
                            cross join Acceptor ac
                            cross join rev_distr_queue dq
                            where dq.o_entryid = @queueEntryId
                            ) 
                        as source ([o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp])
                        on target.[o_distrrecid] = source.[o_distrrecid] and target.[o_sourcerecord] = source.[o_sourcerecord] and target.[o_subscrid] = source.[o_subscrid]
                    when not matched then 
                        insert ( [o_distrrecid], [o_subscrid], [o_ispublished], [o_eventorigin], [o_sourcerecord], [o_sourcerevision], [o_eventtimestamp] )
                        values ( source.[o_distrrecid], source.[o_subscrid], source.[o_ispublished], source.[o_eventorigin], source.[o_sourcerecord], source.[o_sourcerevision], source.[o_eventtimestamp])
                    output inserted.[o_eventid], inserted.[o_distrrecid], inserted.[o_subscrid], inserted.[o_ispublished], inserted.[o_eventorigin],
                           inserted.[o_sourcerecord], inserted.[o_sourcerevision], inserted.[o_eventtimestamp];
                    ";

                    var p = cmd.CreateParameter();
                    p.ParameterName = "@queueEntryId";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal(queueEntryId);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@revoper";
                    p.DbType = DbType.String;
                    p.Direction = ParameterDirection.Input;
                    p.Value = RevisionRecordOrigin.ReferencedFromObject.ToDbString();
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@acceptorhierarchy";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal((int)acceptorHierarchy);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@subshierarchytype";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal((int)subHierarchyType);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@inherhierarchytype";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal((int)inheritanceHierarchyType);
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@donorguid";
                    p.DbType = DbType.Guid;
                    p.Direction = ParameterDirection.Input;
                    p.Value = donorObjGuid;
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@acceptorguid";
                    p.DbType = DbType.Guid;
                    p.Direction = ParameterDirection.Input;
                    p.Value = acceptorObjGuid;
                    cmd.Parameters.Add(p);

                    return Select(cmd);
                });
        }

        /// <summary>
        /// Re-points all assignments of fromSubscription to toSubscription. Rows whose distribution
        /// record and source record already exist under toSubscription are deleted first, whatever
        /// their published state, since after the update they would duplicate the triple every
        /// MERGE here matches on. Example: from holds (10, 5) and (11, 5), to already holds (10,
        /// 5); the first is deleted and only (11, 5) is moved.
        /// </summary>
        public void MoveEventsToAnotherSubscription(IScopedConnection connection, ulong fromSubscription, ulong toSubscription)
        {
            ScopedCommand.Process(
                connection,
                cmd =>
                {
                    // The delete must run before the update in this batch, or the update would
                    // also move the colliding rows. Passing the same id for both sides deletes
                    // every row of that subscription, because each row then matches itself in the
                    // exists check.
                    cmd.CommandText = 
                    @"
                    delete from rev_event_assgnmt
                    where [o_subscrid] = @fromsubscrid
                    and exists 
                        (
                        select null 
                        from rev_event_assgnmt a2 
                        where rev_event_assgnmt.[o_distrrecid] = a2.[o_distrrecid]
                        and rev_event_assgnmt.[o_sourcerecord] = a2.[o_sourcerecord] 
                        and a2.[o_subscrid] = @tosubscrid
                        );
                    update rev_event_assgnmt
                    set [o_subscrid] = @tosubscrid
                    where [o_subscrid] = @fromsubscrid;
                        ";
                    var p = cmd.CreateParameter();
                    p.ParameterName = "@fromsubscrid";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal(fromSubscription);
                    cmd.Parameters.Add(p);
                    p = cmd.CreateParameter();
                    p.ParameterName = "@tosubscrid";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal(toSubscription);
                    cmd.Parameters.Add(p);

                    cmd.ExecuteNonQuery();
                });
        }

        /// <summary>
        /// Runs the command and turns every result row into an EventAssignmentDaoEntry, returning
        /// an empty list when there are none. The factory is built from the open reader before the
        /// first Read so it resolves column ordinals once by name; each SELECT or OUTPUT list
        /// therefore must carry the eight expected column names but may order them freely.
        /// </summary>
        private List<EventAssignmentDaoEntry> Select(DbCommand cmd)
        {
            var result = new List<EventAssignmentDaoEntry>();

            using (var reader = cmd.ExecuteReader())
            {
                var ef = new EventAssignmentDaoEntryFactory(reader);
                while (reader.Read())
                {
                    // ConstructFromCurrentRow is called only after Read returned true, so it
                    // always sees a current row.
                    result.Add(ef.ConstructFromCurrentRow(reader));
                }
            }

            return result;
        } 

        // For query plan information on this method, see:
        //   rev_event_assgnmt.[ndx_rev_event_assgnmt_purge_distrid].sql
        //   rev_push_queue.[ndx_rev_push_queue_eventid].sql
        public void PurgePublishedEventsNotInQueue(IScopedConnection connection, ulong distRecordId, out bool noEventsLeft)
        {
            // remains is a captured local because the callback passed to ScopedCommand.Process
            // cannot assign the out parameter directly.
            var remains = false;
            ScopedCommand.Process(
                connection,
                cmd =>
                {
                    // Deletes the published rows of the distribution record that no rev_push_queue
                    // entry still points at, then sets @remains to 'Y' if any row of that record
                    // is left, whether unpublished or still queued. The existence check follows
                    // the delete in the same batch, so it sees the state after deletion.
                    cmd.CommandText = 
                    @"
                    delete from [rev_event_assgnmt]
                    where [o_distrrecid] = @distrrecid
                    and [o_ispublished] = 'Y' and not exists (select null from rev_push_queue q where q.[o_eventid] = [rev_event_assgnmt].[o_eventid]);
                    select @remains = (case when exists (select null from [rev_event_assgnmt] where [o_distrrecid] = @distrrecid)
                                       then 'Y' 
                                       else 'N'
                                       end);";
                    var p = cmd.CreateParameter();
                    p.ParameterName = "@distrrecid";
                    p.Direction = ParameterDirection.Input;
                    p.Value = new decimal(distRecordId);
                    cmd.Parameters.Add(p);

                    var p2 = cmd.CreateParameter();
                    p2.ParameterName = "@remains";
                    p2.DbType = DbType.String;
                    // Seeded with 'N' going in; the batch overwrites it with 'Y' or 'N'.
                    p2.Direction = ParameterDirection.InputOutput;
                    p2.Value = "N";
                    cmd.Parameters.Add(p2);

                    cmd.ExecuteNonQuery();

                    // Any value other than the exact string 'Y' counts as nothing left; this
                    // comparison is case-sensitive, unlike the one in SetPublished.
                    remains = "Y".Equals(p2.Value as string);
                });

            // noEventsLeft is true when the distribution record has no assignment rows at all
            // after the purge, which is also the result for a record that never had any.
            noEventsLeft = !remains;
        }

        /// <summary>
        /// Reads assignment rows from a DbDataReader using column ordinals looked up once per
        /// result set rather than once per row. It is public and nested, so other code in the
        /// assembly can use it on readers that carry the same column names.
        /// </summary>
        public class EventAssignmentDaoEntryFactory
        {
            public EventAssignmentDaoEntryFactory(DbDataReader reader)
            {
                // Ordinals are looked up only when the reader has rows; for an empty result every
                // ordinal stays 0, which is never used because Read returns false before any row
                // is built. GetOrdinal throws IndexOutOfRangeException if a column name is
                // missing.
                EventIdOrd = reader.HasRows ? reader.GetOrdinal("o_eventid") : 0;
                DistRecordIdOrd = reader.HasRows ? reader.GetOrdinal("o_distrrecid") : 0;
                SubscIdOrd = reader.HasRows ? reader.GetOrdinal("o_subscrid") : 0;
                IsPublishedOrd = reader.HasRows ? reader.GetOrdinal("o_ispublished") : 0;
                OriginOrd = reader.HasRows ? reader.GetOrdinal("o_eventorigin") : 0;
                SrcRecOrd = reader.HasRows ? reader.GetOrdinal("o_sourcerecord") : 0;
                RevOrd = reader.HasRows ? reader.GetOrdinal("o_sourcerevision") : 0;
                TstOrd = reader.HasRows ? reader.GetOrdinal("o_eventtimestamp") : 0;
            }

            /// <summary>
            /// Builds one entry from the reader's current row; the caller must already have called
            /// Read with a true result.
            /// </summary>
            public EventAssignmentDaoEntry ConstructFromCurrentRow(DbDataReader reader)
            {
                // The decimal-to-ulong conversion drops any fractional part and throws
                // OverflowException when the value is negative or exceeds ulong.MaxValue.
                var eventid = (ulong)(reader.GetDecimal(EventIdOrd));
                var distrrecid = (ulong)(reader.GetDecimal(DistRecordIdOrd));
                var subscrid = (ulong)(reader.GetDecimal(SubscIdOrd));
                // Any value other than 'Y' or 'y', including 'N', reads as not published.
                var ispublished = reader.GetString(IsPublishedOrd).Equals("Y", StringComparison.InvariantCultureIgnoreCase);
                var eventorigin = reader.GetEventOrigin(OriginOrd);
                var sourcerecord = (ulong)(reader.GetDecimal(SrcRecOrd));
                var sourcerevision = (ulong)(reader.GetDecimal(RevOrd));
                var eventtimestamp = reader.GetUtcTime(TstOrd);

                var entry = new EventAssignmentDaoEntry(eventid, distrrecid, subscrid, ispublished, eventorigin, sourcerecord,
                                                        sourcerevision, eventtimestamp);
                return entry;
            }

            /// <summary>
            /// These ordinals are set only in the constructor; protected access lets a derived
            /// factory read them.
            /// </summary>
            protected int EventIdOrd { get; private set; }
            protected int DistRecordIdOrd { get; private set; }
            protected int SubscIdOrd { get; private set; }
            protected int IsPublishedOrd { get; private set; }
            protected int OriginOrd { get; private set; }
            protected int SrcRecOrd { get; private set; }
            protected int RevOrd { get; private set; }
            protected int TstOrd { get; private set; }
        }
    }
}
