/*
 * Queues subscription-change tasks in rev_distr_queue when an object's place in a hierarchy or its
 * subscription link changes. Each method runs one T-SQL insert against the connection passed in.
 * Each method copies ordering and timing columns from an existing queue row found by its entry id,
 * so that row must already exist for anything to be queued. The parent-change and link-change
 * methods walk rev_curr_hierarchy upward with recursive CTEs and tag each path with +1 or -1. They
 * then add the highest and lowest tag for each active subscriber to decide whether its
 * subscription was gained, lost or unchanged. The propagate and get-referenced methods instead fan
 * a source row out to one object or to its direct children, and no state is kept between calls.
 */
using System;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.SqlServer
{
    /// <summary>
    /// Holds no fields; every method takes its connection per call, only inserts into
    /// rev_distr_queue and returns nothing, so callers do not learn how many rows were queued.
    /// </summary>
    internal class SubscriptionInheritanceDaoImpl : ISubscriptionInheritanceDao
    {
        /// <summary>
        /// Handles an object that moved from oldParentGuid to newParentGuid in the inheritance
        /// hierarchy, where subscriptions are looked up through a second, subscription hierarchy
        /// entered from each inheritance ancestor. Each active subscription whose reachability
        /// changed gets one SubscriptionChange row, copied from the queue entry sourceQueueEntryId
        /// and marked as added or removed.
        /// </summary>
        public void EnqueueSubscriptionChangeTasksFromParentChange(IScopedConnection connection, ulong sourceQueueEntryId, HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType, Guid oldParentGuid, Guid newParentGuid)
        {
            // The lambda sets the statement text and eight named input parameters on the command
            // it receives, then executes it once. The recursive CTEs set no MAXRECURSION option,
            // so SQL Server's default limit of 100 recursion levels bounds how deep a walked
            // hierarchy may be.
            ScopedCommand.Process(connection, cmd =>
                {
                    // InherHierarchyWalk starts at the new parent tagged +1 and the old parent
                    // tagged -1, but only if that guid has a row of the inheritance type. It then
                    // climbs o_parentguid links, keeping the tag, and stops where a parent has no
                    // such row. SubsHierarchyWalk re-enters each visited node in the subscription
                    // hierarchy and climbs that hierarchy too. Per subscription, max(bal)+min(bal)
                    // is 2 when it is reached only from the new side (+1+1), -2 when reached only
                    // from the old side, or 0 when reached from both, for example above the shared
                    // ancestor; zero balances are dropped.
                    cmd.CommandText = @"   
                                with
                                InherHierarchyWalk (node, bal) as
                                    (
                                    select h.o_objguid, +1
                                        from rev_curr_hierarchy h where h.o_objguid= @newparentguid and h.[o_hierarchytype] = @inherhierarchytype
                                    union all
                                    select h.o_objguid, -1
                                        from rev_curr_hierarchy h where h.o_objguid= @oldparentguid and h.[o_hierarchytype] = @inherhierarchytype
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
                                AllSubscriptions (id, bal) as
                                    (
                                    select distinct s.o_subscrid, hw.bal
                                    from SubsHierarchyWalk hw 
                                    join rev_subscriber s on hw.snode = s.o_rootobjguid
                                    where s.o_isactive = N'Y'
                                    ),
                                SubscriptionBalance (id, bal) as
                                    (
                                    select id, max(bal) + min(bal) from AllSubscriptions
                                    group by id
                                    having max(bal) + min(bal) <> 0
                                    )
                                insert into rev_distr_queue 
                                    ([o_processtype], [o_distrrecid], [o_revoper], [o_subscrid], [o_ordinalno], [o_revseqno], [o_revtime], [o_sourcerecord])
                                    (
                                    select  convert(char(1),@processtype), src.[o_distrrecid], 
                                            convert(char(1), case when sb.bal < 0 then @revoperMinus else @revoperPlus end), 
                                            sb.id, src.[o_ordinalno], src.[o_revseqno], src.[o_revtime], src.[o_distrrecid]
                                    from SubscriptionBalance sb
                                    cross join rev_distr_queue src
                                    where src.[o_entryid] = @entryid
                                    );
                                    ";

                    // @entryid picks the source queue row whose o_distrrecid, o_ordinalno,
                    // o_revseqno and o_revtime fill every new row, with o_distrrecid also stored
                    // as o_sourcerecord. If no row has this entry id, the cross join is empty and
                    // nothing is inserted. The ulong cast to Decimal keeps the whole unsigned
                    // range exactly.
                    var param = cmd.CreateParameter();
                    param.ParameterName = "@entryid";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)sourceQueueEntryId;
                    cmd.Parameters.Add(param);

                    // The statement converts this code to char(1), so only its first character
                    // lands in o_processtype; every row this method queues gets the
                    // SubscriptionChange code.
                    param = cmd.CreateParameter();
                    param.ParameterName = "@processtype";
                    param.DbType = System.Data.DbType.String;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = RecordProcessingTypeExtensions.ToDbString(DistributionQueueTaskType.SubscriptionChange);
                    cmd.Parameters.Add(param);

                    // Used for a subscription whose balance is positive, that is one reached only
                    // through the new parent (bal = 2).
                    param = cmd.CreateParameter();
                    param.ParameterName = "@revoperPlus";
                    param.DbType = System.Data.DbType.String;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = RevisionRecordOriginExtensions.ToDbString(RevisionRecordOrigin.Inheritance_SubAdded);
                    cmd.Parameters.Add(param);

                    // Used when the balance is negative, for example -2 for a subscription reached
                    // only through the old parent; like @processtype, it is cut to one character
                    // by the insert.
                    param = cmd.CreateParameter();
                    param.ParameterName = "@revoperMinus";
                    param.DbType = System.Data.DbType.String;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = RevisionRecordOriginExtensions.ToDbString(RevisionRecordOrigin.Inheritance_SubRemoved);
                    cmd.Parameters.Add(param);

                    // Both hierarchy-type enums are sent as their numeric values. The subscription
                    // type filters every step of SubsHierarchyWalk, and the inheritance type
                    // filters every step of InherHierarchyWalk.
                    param = cmd.CreateParameter();
                    param.ParameterName = "@subshierarchytype";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)subHierarchyType;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@inherhierarchytype";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)inheritanceHierarchyType;
                    cmd.Parameters.Add(param);

                    // If oldParentGuid equals newParentGuid, each node is visited once with +1 and
                    // once with -1, every balance is 0 and nothing is queued.
                    param = cmd.CreateParameter();
                    param.ParameterName = "@oldparentguid";
                    param.DbType = System.Data.DbType.Guid;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = oldParentGuid;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@newparentguid";
                    param.DbType = System.Data.DbType.Guid;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = newParentGuid;
                    cmd.Parameters.Add(param);

                    // The affected-row count is not read, so a change that alters no subscription
                    // simply inserts zero rows.
                    cmd.ExecuteNonQuery();
                });
        }

        /// <summary>
        /// Handles a move between inheritance parents that happens together with the object being
        /// linked to or unlinked from linkParentGuid in the subscription hierarchy. Both effects
        /// are folded into one balance per subscription. gotLinked decides whether paths from the
        /// link parent count as gained (+1) or lost (-1).
        /// </summary>
        public void EnqueueSubscriptionChangeTasksFromParentAndSubscriptionLinkChange(IScopedConnection connection, ulong queueEntryId, HierarchyType subHierarchyType, bool gotLinked, Guid linkParentGuid, HierarchyType inheritanceHierarchyType, Guid oldParentGuid, Guid newParentGuid)
        {
            ScopedCommand.Process(connection, cmd =>
                {

                    // Here the old and new parent guids are anchored as plain values rather than
                    // looked up first. A guid with no inheritance row is still emitted, but it
                    // joins nothing afterwards and so adds no subscriptions. The link parent
                    // enters SubsHierarchyWalk directly with @lnkmode. Example with gotLinked
                    // true: a subscription reached via the old parent (-1) and via the link (+1)
                    // gets 1 + -1 = 0 and is skipped. A subscription reached only via the new
                    // parent or only via the link gets 1 + 1 = 2 and is queued as added.
                    cmd.CommandText = @"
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
                    SubscriptionBalance (id, bal) as
                        (
                        select id, bal from AllSubscriptions
                        where bal <> 0
                        )
                    insert into rev_distr_queue 
                        ([o_processtype], [o_distrrecid], [o_revoper], [o_subscrid], [o_ordinalno], [o_revseqno], [o_revtime], [o_sourcerecord])
                        (
                        select  convert(char(1),@processtype), src.[o_distrrecid], 
                                convert(char(1), case when sb.bal < 0 then @revoperMinus else @revoperPlus end), 
                                sb.id, src.[o_ordinalno], src.[o_revseqno], src.[o_revtime], src.[o_distrrecid]
                        from SubscriptionBalance sb
                        cross join rev_distr_queue src
                        where src.[o_entryid] = @entryid
                        );
                        ";

                    // Source queue row for the copied columns; an entry id with no queue row means
                    // nothing is inserted.
                    var param = cmd.CreateParameter();
                    param.ParameterName = "@entryid";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)queueEntryId;
                    cmd.Parameters.Add(param);

                    // Filters the link-parent anchor and every upward step of SubsHierarchyWalk,
                    // while @inherhierarchytype filters only InherHierarchyWalk.
                    param = cmd.CreateParameter();
                    param.ParameterName = "@subshierarchytype";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)subHierarchyType;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@inherhierarchytype";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)inheritanceHierarchyType;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@newparentguid";
                    param.DbType = System.Data.DbType.Guid;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = newParentGuid;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@oldparentguid";
                    param.DbType = System.Data.DbType.Guid;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = oldParentGuid;
                    cmd.Parameters.Add(param);

                    // If linkParentGuid has no row of the subscription hierarchy type, only the
                    // parent-change paths contribute to the balances.
                    param = cmd.CreateParameter();
                    param.ParameterName = "@linkparentguid";
                    param.DbType = System.Data.DbType.Guid;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = linkParentGuid;
                    cmd.Parameters.Add(param);

                    // Tag for paths that start at the link parent: +1 when the object got linked,
                    // -1 when it was unlinked. It is bound as Int32, like the literal ±1 tags it
                    // is unioned with.
                    param = cmd.CreateParameter();
                    param.ParameterName = "@lnkmode";
                    param.DbType = System.Data.DbType.Int32;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = gotLinked ? 1 : -1;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@processtype";
                    param.DbType = System.Data.DbType.String;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = RecordProcessingTypeExtensions.ToDbString(DistributionQueueTaskType.SubscriptionChange);
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@revoperPlus";
                    param.DbType = System.Data.DbType.String;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = RevisionRecordOriginExtensions.ToDbString(RevisionRecordOrigin.Inheritance_SubAdded);
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@revoperMinus";
                    param.DbType = System.Data.DbType.String;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = RevisionRecordOriginExtensions.ToDbString(RevisionRecordOrigin.Inheritance_SubRemoved);
                    cmd.Parameters.Add(param);


                    // Runs the CTEs and the insert as one statement; the returned row count is
                    // ignored.
                    cmd.ExecuteNonQuery();
                });
        }

        /// <summary>
        /// Handles only a link change: the object was linked to or unlinked from linkParentGuid in
        /// the subscription hierarchy. Every active subscription rooted at that parent or at any of
        /// its ancestors is queued as added or removed.
        /// </summary>
        public void EnqueueSubscriptionChangeTasksFromSubscriptionLinkChange(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType subHierarchyType, bool gotLinked, Guid linkParentGuid, HierarchyType inheritanceHierarchyType)
        {
            ScopedCommand.Process(connection, cmd =>
                {

                    // Every walked node carries the same @lnkmode, so max+min for each
                    // subscription is always 2 when linked or -2 when unlinked, and the bal <> 0
                    // filter never drops a row here. Each active subscription reached gets one
                    // queue row per matching source row. If linkParentGuid has no row of the
                    // subscription hierarchy type, the walk is empty and nothing is queued.
                    cmd.CommandText = @"
                    with 
                    SubsHierarchyWalk (snode, mode) as
                        (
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
                    SubscriptionBalance (id, bal) as
                        (
                        select id, bal from AllSubscriptions
                        where bal <> 0
                        )
                    insert into rev_distr_queue 
                        ([o_processtype], [o_distrrecid], [o_revoper], [o_subscrid], [o_ordinalno], [o_revseqno], [o_revtime], [o_sourcerecord])
                        (
                        select  convert(char(1),@processtype), src.[o_distrrecid], 
                                convert(char(1), case when sb.bal < 0 then @revoperMinus else @revoperPlus end), 
                                sb.id, src.[o_ordinalno], src.[o_revseqno], src.[o_revtime], src.[o_distrrecid]
                        from SubscriptionBalance sb
                        cross join rev_distr_queue src
                        where src.[o_entryid] = @entryid
                        );
                        ";

                    // Names the source queue row whose distribution record, ordinal, sequence
                    // number and time are copied into each new row.
                    var param = cmd.CreateParameter();
                    param.ParameterName = "@entryid";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)queueEntryId;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@objectguid";
                    param.DbType = System.Data.DbType.Guid;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = objectGuid;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@subshierarchytype";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)subHierarchyType;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@inherhierarchytype";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)inheritanceHierarchyType;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@linkparentguid";
                    param.DbType = System.Data.DbType.Guid;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = linkParentGuid;
                    cmd.Parameters.Add(param);

                    // +1 when gotLinked, otherwise -1; this sign alone chooses between
                    // @revoperPlus and @revoperMinus in the insert.
                    param = cmd.CreateParameter();
                    param.ParameterName = "@lnkmode";
                    param.DbType = System.Data.DbType.Int32;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = gotLinked ? 1 : -1;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@processtype";
                    param.DbType = System.Data.DbType.String;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = RecordProcessingTypeExtensions.ToDbString(DistributionQueueTaskType.SubscriptionChange);
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@revoperPlus";
                    param.DbType = System.Data.DbType.String;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = RevisionRecordOriginExtensions.ToDbString(RevisionRecordOrigin.Inheritance_SubAdded);
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@revoperMinus";
                    param.DbType = System.Data.DbType.String;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = RevisionRecordOriginExtensions.ToDbString(RevisionRecordOrigin.Inheritance_SubRemoved);
                    cmd.Parameters.Add(param);

                    // The row count is not returned to the caller.
                    cmd.ExecuteNonQuery();
                });
        }

        /// <summary>
        /// Single-hierarchy form of the parent change: subscriptions are found in the same
        /// hierarchy that holds the old and new parents, with no second walk.
        /// </summary>
        public void EnqueueSubscriptionChangeTasksFromParentChange(IScopedConnection connection, ulong sourceQueueEntryId, HierarchyType hierarchyType, Guid oldParentGuid, Guid newParentGuid)
        {
            ScopedCommand.Process(connection, cmd =>
                {
                    // HierarchyWalk climbs from the old parent (-1) and the new parent (+1)
                    // through o_parentguid within one hierarchy type. AllSubscriptions keeps one
                    // row per visit, so a subscription may appear several times, but only its
                    // highest and lowest tag count. Reached from both sides gives 1 + -1 = 0 and
                    // is dropped; reached only from the old parent gives -1 + -1 = -2 and is
                    // queued as removed. So when both parents have rows, subscriptions rooted at
                    // or above their nearest shared ancestor are not queued.
                    cmd.CommandText = @"   
                                with HierarchyWalk (node, bal) as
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
                                AllSubscriptions (id, bal) as
                                    (
                                    select s.o_subscrid, hw.bal
                                    from HierarchyWalk hw 
                                    join rev_subscriber s on hw.node = s.o_rootobjguid
                                    where s.o_isactive = N'Y'
                                    ),
                                SubscriptionBalance (id, bal) as
                                    (
                                    select id, max(bal) + min(bal) from AllSubscriptions
                                    group by id
                                    having max(bal) + min(bal) <> 0
                                    )
                                insert into rev_distr_queue 
                                    ([o_processtype], [o_distrrecid], [o_revoper], [o_subscrid], [o_ordinalno], [o_revseqno], [o_revtime], [o_sourcerecord])
                                    (
                                    select  convert(char(1),@processtype), src.[o_distrrecid], 
                                            convert(char(1), case when sb.bal < 0 then @revoperMinus else @revoperPlus end), 
                                            sb.id, src.[o_ordinalno], src.[o_revseqno], src.[o_revtime], src.[o_distrrecid]
                                    from SubscriptionBalance sb
                                    cross join rev_distr_queue src
                                    where src.[o_entryid] = @entryid
                                    );
                                    ";

                    // Source queue entry; its columns fill the new rows, and its o_distrrecid
                    // becomes o_sourcerecord.
                    var param = cmd.CreateParameter();
                    param.ParameterName = "@entryid";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)sourceQueueEntryId;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@processtype";
                    param.DbType = System.Data.DbType.String;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = RecordProcessingTypeExtensions.ToDbString(DistributionQueueTaskType.SubscriptionChange);
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@revoperPlus";
                    param.DbType = System.Data.DbType.String;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = RevisionRecordOriginExtensions.ToDbString(RevisionRecordOrigin.Inheritance_SubAdded);
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@revoperMinus";
                    param.DbType = System.Data.DbType.String;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = RevisionRecordOriginExtensions.ToDbString(RevisionRecordOrigin.Inheritance_SubRemoved);
                    cmd.Parameters.Add(param);

                    // Filters both anchors and every climb step, so a parent with no row of this
                    // hierarchy type starts no walk.
                    param = cmd.CreateParameter();
                    param.ParameterName = "@hierarchytype";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)hierarchyType;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@oldparentguid";
                    param.DbType = System.Data.DbType.Guid;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = oldParentGuid;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@newparentguid";
                    param.DbType = System.Data.DbType.Guid;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = newParentGuid;
                    cmd.Parameters.Add(param);

                    // No result is read back.
                    cmd.ExecuteNonQuery();


                });
        }

        /// <summary>
        /// Copies the queue row queueEntryId once for each direct child of parentGuid in the given
        /// hierarchy, changing only o_distrrecid to the child's distribution record. Task type,
        /// operation, subscription and source record are kept as they are in the source row.
        /// </summary>
        public void PropagateSubscriptionChangeTaskToDependants(IScopedConnection connection, ulong queueEntryId, HierarchyType hierarchyType, Guid parentGuid)
        {
            ScopedCommand.Process(connection, cmd =>
                {
                    // Only rows whose o_parentguid equals @parentguid are taken, one level deep,
                    // so grandchildren get nothing from this statement. A parent with three
                    // children inserts three rows. A parent with no children, or an entry id with
                    // no queue row, inserts none.
                    cmd.CommandText = @"   with ChildObjects (childGuid, recid) as
                                            (
                                            select h.o_objguid, h.o_distrrecid
                                            from rev_curr_hierarchy h
                                            where h.o_parentguid = @parentguid and h.[o_hierarchytype] = @hierarchytype
                                            )
                                        insert into rev_distr_queue 
                                            ([o_processtype], [o_distrrecid], [o_revoper], [o_subscrid], [o_ordinalno], [o_revseqno], [o_revtime], [o_sourcerecord])
                                            (
                                            select src.[o_processtype], cr.recid, src.[o_revoper], src.[o_subscrid], src.[o_ordinalno], src.[o_revseqno], src.[o_revtime], src.[o_sourcerecord]
                                            from ChildObjects cr
                                            cross join rev_distr_queue src
                                            where src.[o_entryid] = @entryid
                                            );
                                    ";

                    var param = cmd.CreateParameter();
                    param.ParameterName = "@entryid";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)queueEntryId;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@hierarchytype";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)hierarchyType;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@parentguid";
                    param.DbType = System.Data.DbType.Guid;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = parentGuid;
                    cmd.Parameters.Add(param);

                    // The row count is discarded.
                    cmd.ExecuteNonQuery();
                });
        }

        /// <summary>
        /// For each direct child of parentGuid, queues a SubscriptionChange row marked
        /// Inheritance_GetReferenced for the single given subscription, rather than for
        /// subscriptions found by walking the hierarchy.
        /// </summary>
        public void EnqueueGetReferencedTaskToDependants(IScopedConnection connection, ulong sourceQueueEntryId, HierarchyType hierarchyType, Guid parentGuid, ulong subscription)
        {
            ScopedCommand.Process(connection, cmd =>
                {
                    // Ordinal, sequence number and time come from the source entry. o_sourcerecord
                    // is the literal 0 instead of the source's distribution record, and o_subscrid
                    // is @subscription rather than the source row's value. Children are rows whose
                    // o_parentguid is @parentguid, one level deep.
                    cmd.CommandText = @"   
                                with ChildObjects (childGuid, recid) as
                                            (
                                            select h.o_objguid, h.o_distrrecid
                                            from rev_curr_hierarchy h
                                            where h.o_parentguid = @parentguid and h.[o_hierarchytype] = @hierarchytype
                                            )
                                insert into rev_distr_queue 
                                    ([o_processtype], [o_distrrecid], [o_revoper], [o_subscrid], [o_ordinalno], [o_revseqno], [o_revtime], [o_sourcerecord])
                                    (
                                    select  convert(char(1),@processtype), cr.recid, 
                                            convert(char(1), @revoperPlus), 
                                            @subscription, src.[o_ordinalno], src.[o_revseqno], src.[o_revtime], 0
                                    from ChildObjects cr
                                         cross join rev_distr_queue src
                                    where src.[o_entryid] = @entryid
                                    );
                                    ";

                    var param = cmd.CreateParameter();
                    param.ParameterName = "@entryid";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)sourceQueueEntryId;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@processtype";
                    param.DbType = System.Data.DbType.String;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = RecordProcessingTypeExtensions.ToDbString(DistributionQueueTaskType.SubscriptionChange);
                    cmd.Parameters.Add(param);

                    // Keeps the @revoperPlus name used by the other statements, but here it
                    // carries the Inheritance_GetReferenced code, which the insert cuts to one
                    // character.
                    param = cmd.CreateParameter();
                    param.ParameterName = "@revoperPlus";
                    param.DbType = System.Data.DbType.String;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = RevisionRecordOriginExtensions.ToDbString(RevisionRecordOrigin.Inheritance_GetReferenced);
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@hierarchytype";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)hierarchyType;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@parentguid";
                    param.DbType = System.Data.DbType.Guid;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = parentGuid;
                    cmd.Parameters.Add(param);

                    // The ulong subscription id is sent as Decimal so the full unsigned range is
                    // kept.
                    param = cmd.CreateParameter();
                    param.ParameterName = "@subscription";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)subscription;
                    cmd.Parameters.Add(param);



                    // No rows are inserted when parentGuid has no children of this hierarchy type
                    // or the entry id matches no queue row.
                    cmd.ExecuteNonQuery();


                });
        }

        /// <summary>
        /// Same copy as PropagateSubscriptionChangeTaskToDependants, but aimed at objectGuid itself
        /// instead of its children. The source queue row is duplicated with o_distrrecid replaced
        /// by that object's distribution record.
        /// </summary>
        public void PropagateSubscriptionChangeTaskToAnotherObject(IScopedConnection connection, ulong queueEntryId, HierarchyType hierarchyType, Guid objectGuid)
        {
            ScopedCommand.Process(connection, cmd =>
                {
                    // The Objects CTE matches o_objguid, not o_parentguid, so it yields the
                    // object's own row or rows of this hierarchy type. If the object has no row of
                    // that type, nothing is inserted.
                    cmd.CommandText = @"   with Objects (childGuid, recid) as
                                            (
                                            select h.o_objguid, h.o_distrrecid
                                            from rev_curr_hierarchy h
                                            where h.o_objguid = @parentguid and h.[o_hierarchytype] = @hierarchytype
                                            )
                                        insert into rev_distr_queue 
                                            ([o_processtype], [o_distrrecid], [o_revoper], [o_subscrid], [o_ordinalno], [o_revseqno], [o_revtime], [o_sourcerecord])
                                            (
                                            select src.[o_processtype], cr.recid, src.[o_revoper], src.[o_subscrid], src.[o_ordinalno], src.[o_revseqno], src.[o_revtime], src.[o_sourcerecord]
                                            from Objects cr
                                            cross join rev_distr_queue src
                                            where src.[o_entryid] = @entryid
                                            );
                                    ";

                    var param = cmd.CreateParameter();
                    param.ParameterName = "@entryid";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)queueEntryId;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@hierarchytype";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)hierarchyType;
                    cmd.Parameters.Add(param);

                    // objectGuid is bound under the name @parentguid because that is the name the
                    // statement text uses; renaming one without the other breaks the binding.
                    param = cmd.CreateParameter();
                    param.ParameterName = "@parentguid";
                    param.DbType = System.Data.DbType.Guid;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = objectGuid;
                    cmd.Parameters.Add(param);

                    cmd.ExecuteNonQuery();
                });
        }

        /// <summary>
        /// Single-object form of EnqueueGetReferencedTaskToDependants: queues a GetReferenced
        /// SubscriptionChange row for objectGuid's own distribution record and the given
        /// subscription.
        /// </summary>
        public void EnqueueGetReferencedTaskToObject(IScopedConnection connection, ulong sourceQueueEntryId, HierarchyType hierarchyType, Guid objectGuid, ulong subscription)
        {
            ScopedCommand.Process(connection, cmd =>
                {
                    // Ordering and timing columns come from the source entry, while o_sourcerecord
                    // is set to 0 and o_subscrid to @subscription, as in the dependants form.
                    cmd.CommandText = @"   
                                with Objects (childGuid, recid) as
                                            (
                                            select h.o_objguid, h.o_distrrecid
                                            from rev_curr_hierarchy h
                                            where h.o_objguid = @objectguid and h.[o_hierarchytype] = @hierarchytype
                                            )
                                insert into rev_distr_queue 
                                    ([o_processtype], [o_distrrecid], [o_revoper], [o_subscrid], [o_ordinalno], [o_revseqno], [o_revtime], [o_sourcerecord])
                                    (
                                    select  convert(char(1),@processtype), cr.recid, 
                                            convert(char(1), @revoperPlus), 
                                            @subscription, src.[o_ordinalno], src.[o_revseqno], src.[o_revtime], 0
                                    from Objects cr
                                         cross join rev_distr_queue src
                                    where src.[o_entryid] = @entryid
                                    );
                                    ";

                    var param = cmd.CreateParameter();
                    param.ParameterName = "@entryid";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)sourceQueueEntryId;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@processtype";
                    param.DbType = System.Data.DbType.String;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = RecordProcessingTypeExtensions.ToDbString(DistributionQueueTaskType.SubscriptionChange);
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@revoperPlus";
                    param.DbType = System.Data.DbType.String;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = RevisionRecordOriginExtensions.ToDbString(RevisionRecordOrigin.Inheritance_GetReferenced);
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@hierarchytype";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)hierarchyType;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = "@objectguid";
                    param.DbType = System.Data.DbType.Guid;
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = objectGuid;
                    cmd.Parameters.Add(param);

                    // The Decimal cast keeps the full ulong subscription id.
                    param = cmd.CreateParameter();
                    param.ParameterName = "@subscription";
                    param.Direction = System.Data.ParameterDirection.Input;
                    param.Value = (Decimal)subscription;
                    cmd.Parameters.Add(param);

                    // Executes once; a missing object row or source entry leaves the queue
                    // unchanged.
                    cmd.ExecuteNonQuery();


                });
        }

    }
}
