/*
 * Adds entries to the rev_distr_queue table with Oracle INSERT ... SELECT statements, each new row
 * derived from an existing queue entry found by its entry id. Four methods find the active
 * subscriptions affected by a change of parent or of a subscription link. They climb
 * rev_curr_hierarchy upward from the old, new or link parent and collect the subscriptions whose
 * root object lies on those paths. They then enqueue a plus or minus entry per affected
 * subscription. The other four copy or derive a queue entry onto the direct children of an object,
 * or onto the object's own hierarchy rows. Every method runs one statement through
 * ScopedCommand.Process on the caller's connection and reads nothing back.
 */
using System;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils;
using Bentley.CONNECT.Analytics.UploadClient;
using Oracle.ManagedDataAccess.Client;
using ParameterMode = System.Data.ParameterDirection;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.Oracle
{
    /// <summary>
    /// Holds no state besides the schema helper; each call builds a fresh command on the connection
    /// it is given, so calls do not depend on one another's order.
    /// </summary>
    internal class SubscriptionInheritanceDaoImpl : ISubscriptionInheritanceDao
    {
        /// <summary>
        /// Schema helper for Oracle, created once per instance. Every method passes its SQL text
        /// through FinalProcessStatement and then calls FixParameterBinding on the command, so a
        /// change in this helper affects all eight statements.
        /// </summary>
        private readonly ISchemaWisdom m_schemaWisdom = SchemaWisdomFactory.GetWisdom(DatabaseType.Oracle);




        /// <summary>
        /// If old parent does not allow inheritance aggregation, resulting subscription changes on child objects
        /// are minus, etc.
        /// </summary>
        public void EnqueueSubscriptionChangeTasksFromParentChange(IScopedConnection connection, ulong sourceQueueEntryId, HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType, Guid oldParentGuid, Guid newParentGuid)
        {
            // Each active subscription whose root object lies on an old-side path is tagged -1,
            // and on a new-side path +1. Per subscription, MAX+MIN then gives -2 (old side only,
            // minus entry), +2 (new side only, plus entry) or 0 (both sides, no entry). Repeated
            // hits on one side leave the sum unchanged. Example: subscription S reached twice
            // through the old parent's ancestors and never through the new parent gives MAX -1 +
            // MIN -1 = -2, so one minus row is inserted for S.
            ScopedCommand.Process(connection, cmd =>
            {
                // InherHierarchyWalkOld holds the old parent plus every guid reached by repeatedly
                // following o_parentguid in the inheritance hierarchy. SubsHierarchyClimbOld then
                // climbs the subscription hierarchy from each of those nodes. The Fork join
                // doubles only the LEVEL 1 rows, so SubsHierarchyWalk yields each start object
                // (obj) as well as every parent (par) above it. The new side is built the same way
                // with +1. A node with no row of the subscription hierarchy type starts no climb,
                // so it does not count even as itself.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement(
                    @"
                        INSERT INTO rev_distr_queue 
                            (o_entryid, o_processtype, o_distrrecid, o_revoper, o_subscrid, o_ordinalno, o_revseqno, o_revtime, o_sourcerecord)
                            WITH
                                InherHierarchyWalkOld AS
                                    (
                                    SELECT cast(:oldparentguid as RAW(16)) node FROM DUAL
                                    UNION ALL
                                    SELECT h.o_parentguid node
                                        FROM rev_curr_hierarchy h
                                        START WITH h.o_hierarchytype = :inherhierarchytype AND h.o_objguid = cast(:oldparentguid as RAW(16))
                                        CONNECT BY PRIOR h.o_parentguid = h.o_objguid AND h.o_hierarchytype = :inherhierarchytype
                                    ),
                                SubsHierarchyClimbOld AS
                                    (
                                    SELECT h.o_parentguid par, h.o_objguid obj, LEVEL lev
                                        FROM rev_curr_hierarchy h
                                        START WITH h.o_hierarchytype = :subshierarchytype AND h.o_objguid IN (SELECT node FROM InherHierarchyWalkOld)
                                        CONNECT BY PRIOR h.o_parentguid = h.o_objguid AND h.o_hierarchytype = :subshierarchytype
                                    ),
                                InherHierarchyWalkNew AS
                                    (
                                    SELECT cast(:newparentguid as RAW(16)) node FROM DUAL
                                    UNION ALL
                                    SELECT h.o_parentguid node
                                        FROM rev_curr_hierarchy h
                                        START WITH h.o_hierarchytype = :inherhierarchytype AND h.o_objguid = cast(:newparentguid as RAW(16))
                                        CONNECT BY PRIOR h.o_parentguid = h.o_objguid AND h.o_hierarchytype = :inherhierarchytype
                                    ),
                                SubsHierarchyClimbNew AS
                                    (
                                    SELECT h.o_parentguid par, h.o_objguid obj, LEVEL lev
                                        FROM rev_curr_hierarchy h
                                        START WITH h.o_hierarchytype = :subshierarchytype AND h.o_objguid IN (SELECT node FROM InherHierarchyWalkNew)
                                        CONNECT BY PRIOR h.o_parentguid = h.o_objguid AND h.o_hierarchytype = :subshierarchytype
                                    ),
                                SubsHierarchyClimb AS
                                    (
                                    SELECT cl.par, cl.obj, cl.lev, -1 bal FROM SubsHierarchyClimbOld cl
                                    UNION ALL
                                    SELECT cl.par, cl.obj, cl.lev, 1 bal FROM SubsHierarchyClimbNew cl
                                    ),
                                Fork AS
                                    (
                                    SELECT 1 lev, 1 side FROM DUAL
                                    UNION ALL
                                    SELECT 1 lev, 2 side FROM DUAL
                                    ),
                                SubsHierarchyWalk AS
                                    (
                                    SELECT CASE WHEN f.side = 2 THEN cl.obj ELSE cl.par END snode,
                                        cl.bal bal
                                        FROM SubsHierarchyClimb cl
                                        LEFT OUTER JOIN Fork f ON f.lev=cl.lev
                                    ),
                                AllSubscriptions AS
                                    (
                                    SELECT s.o_subscrid id, hw.bal hmode
                                    FROM SubsHierarchyWalk hw 
                                    JOIN rev_subscriber s ON hw.snode = s.o_rootobjguid
                                    WHERE s.o_isactive = N'Y'
                                    ),
                                SubscriptionBalance AS
                                    (
                                    SELECT s.id, MAX(s.hmode) + MIN(s.hmode) bal FROM AllSubscriptions s
                                    GROUP BY s.id
                                    HAVING MAX(s.hmode) + MIN(s.hmode) <> 0
                                    )
                            SELECT  rev_object_id_seq.NEXTVAL, CAST (:processtype AS CHAR(1)), src.o_distrrecid, 
                                    CAST (CASE WHEN sb.bal < 0 THEN :revoperMinus ELSE :revoperPlus END AS CHAR(1)), 
                                    sb.id, src.o_ordinalno, src.o_revseqno, src.o_revtime, src.o_distrrecid
                            FROM SubscriptionBalance sb
                            CROSS JOIN rev_distr_queue src
                            WHERE src.o_entryid = :entryid
                                ");
                // Called once the final text is set and before any parameter is created; the same
                // order is kept in every method.
                m_schemaWisdom.FixParameterBinding(cmd);

                // The INSERT reads the source rows from the same queue table and cross joins them
                // with each balanced subscription, so an id that matches no entry inserts nothing.
                // The ulong is widened to decimal, which holds every ulong value exactly, for
                // comparison with the numeric o_entryid.
                var prm = cmd.CreateParameter();
                prm.ParameterName = ":entryid";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) sourceQueueEntryId;
                cmd.Parameters.Add(prm);

                // Every inserted row gets the SubscriptionChange task type, whatever the source
                // entry's own type was.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":processtype";
                prm.DbType = System.Data.DbType.String;
                prm.Direction = ParameterMode.Input;
                prm.Value = DistributionQueueTaskType.SubscriptionChange.ToDbString();
                cmd.Parameters.Add(prm);

                // Picked by the CASE when the balance is +2, revoperMinus when it is -2; a zero
                // balance never reaches the CASE because HAVING removes it. Both names appear in
                // the text, so both must be bound.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":revoperPlus";
                prm.DbType = System.Data.DbType.String;
                prm.Direction = ParameterMode.Input;
                prm.Value = RevisionRecordOrigin.SubscriptionHierarchyParentChangedPlus.ToDbString();
                cmd.Parameters.Add(prm);

                // The minus origin marks subscriptions that only the old parent's side reaches.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":revoperMinus";
                prm.DbType = System.Data.DbType.String;
                prm.Direction = ParameterMode.Input;
                prm.Value = RevisionRecordOrigin.SubscriptionHierarchyParentChangedMinus.ToDbString();
                cmd.Parameters.Add(prm);

                // The enum goes in as its integer value, widened to decimal. It is compared with
                // o_hierarchytype in both START WITH and CONNECT BY, so a climb never passes into
                // rows of another hierarchy type.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":subshierarchytype";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) (int) subHierarchyType;
                cmd.Parameters.Add(prm);

                // Limits each parent's ancestor walk to the inheritance hierarchy. It is added
                // once although the text uses it four times.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":inherhierarchytype";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) (int) inheritanceHierarchyType;
                cmd.Parameters.Add(prm);

                // Guid.ToByteArray gives the 16 bytes that the SQL casts to RAW(16). A row matches
                // only if its stored guid uses the same byte layout. This value drives the -1
                // side.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":oldparentguid";
                prm.DbType = System.Data.DbType.Binary;
                prm.Direction = ParameterMode.Input;
                prm.Value = oldParentGuid.ToByteArray();
                cmd.Parameters.Add(prm);

                // Drives the +1 side. If the new parent equals the old one, both walks are
                // identical, every subscription balances to 0 and nothing is inserted.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":newparentguid";
                prm.DbType = System.Data.DbType.Binary;
                prm.Direction = ParameterMode.Input;
                prm.Value = newParentGuid.ToByteArray();
                cmd.Parameters.Add(prm);

                // Each inserted row draws its own rev_object_id_seq value as o_entryid. It also
                // copies ordinal, revision sequence and time from the source entry and stores the
                // source o_distrrecid both as its own record and as o_sourcerecord.
                cmd.ExecuteNonQuery();
            });
        }



        /// <summary>
        /// Weighs a parent change and a subscription link change in one balance. The old and new
        /// parents contribute -1 and +1 through their inheritance walks, as in the first method. A
        /// third climb from linkParentGuid contributes +1 when gotLinked is true and -1 otherwise.
        /// Every tag is ±1, so MAX+MIN still yields only -2, 0 or +2. Example: a subscription
        /// reached through the old parent (-1) and through the link while linking (+1) sums to 0
        /// and gets no entry. One reached only through the link while unlinking sums to -2 and gets
        /// a minus entry.
        /// </summary>
        public void EnqueueSubscriptionChangeTasksFromParentAndSubscriptionLinkChange(IScopedConnection connection, ulong queueEntryId, HierarchyType subHierarchyType, bool gotLinked, Guid linkParentGuid, HierarchyType inheritanceHierarchyType, Guid oldParentGuid, Guid newParentGuid)
        {
            // Runs as one INSERT ... SELECT on the caller's connection; neither the count nor the
            // new ids are returned.
            ScopedCommand.Process(connection, cmd =>
            {
                // SubsHierarchyClimbLnk starts directly at the link parent in the subscription
                // hierarchy, without the inheritance walk that the old and new parents get. Its
                // rows carry :lnkmode as their balance, cast to number so it shares one UNION ALL
                // column with the literal -1 and 1. The Fork join again adds each LEVEL 1 object
                // itself to the walk.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement(@"
                    INSERT INTO rev_distr_queue 
                        (o_entryid, o_processtype, o_distrrecid, o_revoper, o_subscrid, o_ordinalno, o_revseqno, o_revtime, o_sourcerecord)
                    WITH 
                    InherHierarchyWalkOld AS
                        (
                        SELECT cast(:oldparentguid as RAW(16)) node FROM DUAL
                        UNION ALL
                        SELECT h.o_parentguid node
                            FROM rev_curr_hierarchy h
                            START WITH h.o_hierarchytype = :inherhierarchytype AND h.o_objguid = cast(:oldparentguid as RAW(16))
                            CONNECT BY PRIOR h.o_parentguid = h.o_objguid AND h.o_hierarchytype = :inherhierarchytype
                        ),
                    SubsHierarchyClimbOld AS
                        (
                        SELECT h.o_parentguid par, h.o_objguid obj, LEVEL lev
                            FROM rev_curr_hierarchy h
                            START WITH h.o_hierarchytype = :subshierarchytype AND h.o_objguid IN (SELECT node FROM InherHierarchyWalkOld)
                            CONNECT BY PRIOR h.o_parentguid = h.o_objguid AND h.o_hierarchytype = :subshierarchytype
                        ),
                    InherHierarchyWalkNew AS
                        (
                        SELECT cast(:newparentguid as RAW(16)) node FROM DUAL
                        UNION ALL
                        SELECT h.o_parentguid node
                            FROM rev_curr_hierarchy h
                            START WITH h.o_hierarchytype = :inherhierarchytype AND h.o_objguid = cast(:newparentguid as RAW(16))
                            CONNECT BY PRIOR h.o_parentguid = h.o_objguid AND h.o_hierarchytype = :inherhierarchytype
                        ),
                    SubsHierarchyClimbNew AS
                        (
                        SELECT h.o_parentguid par, h.o_objguid obj, LEVEL lev
                            FROM rev_curr_hierarchy h
                            START WITH h.o_hierarchytype = :subshierarchytype AND h.o_objguid IN (SELECT node FROM InherHierarchyWalkNew)
                            CONNECT BY PRIOR h.o_parentguid = h.o_objguid AND h.o_hierarchytype = :subshierarchytype
                        ),
                    SubsHierarchyClimbLnk AS
                        (
                        SELECT h.o_parentguid par, h.o_objguid obj, LEVEL lev
                            FROM rev_curr_hierarchy h
                            START WITH h.o_hierarchytype = :subshierarchytype AND h.o_objguid = cast(:linkparentguid as RAW(16))
                            CONNECT BY PRIOR h.o_parentguid = h.o_objguid AND h.o_hierarchytype = :subshierarchytype
                        ),
                    SubsHierarchyClimb AS
                        (
                        SELECT cl.par, cl.obj, cl.lev, -1 bal FROM SubsHierarchyClimbOld cl
                        UNION ALL
                        SELECT cl.par, cl.obj, cl.lev, 1 bal FROM SubsHierarchyClimbNew cl
                        UNION ALL
                        SELECT cl.par, cl.obj, cl.lev, cast(:lnkmode as number(20,0)) bal FROM SubsHierarchyClimbLnk cl
                        ),
                    Fork AS
                        (
                        SELECT 1 lev, 1 side FROM DUAL
                        UNION ALL
                        SELECT 1 lev, 2 side FROM DUAL
                        ),
                    SubsHierarchyWalk AS
                        (
                        SELECT CASE WHEN f.side = 2 THEN cl.obj ELSE cl.par END snode,
                            cl.bal bal
                            FROM SubsHierarchyClimb cl
                            LEFT OUTER JOIN Fork f ON f.lev=cl.lev
                        ),
                    AllSubscriptions AS
                        (
                        SELECT s.o_subscrid id, hw.bal hmode
                        FROM SubsHierarchyWalk hw 
                        JOIN rev_subscriber s ON hw.snode = s.o_rootobjguid
                        WHERE s.o_isactive = N'Y'
                        ),
                    SubscriptionBalance AS
                        (
                        SELECT s.id, MAX(s.hmode) + MIN(s.hmode) bal FROM AllSubscriptions s
                        GROUP BY s.id
                        HAVING MAX(s.hmode) + MIN(s.hmode) <> 0
                        )
                    SELECT  rev_object_id_seq.NEXTVAL, CAST(:processtype AS CHAR(1)), src.o_distrrecid, 
                            CAST(CASE when sb.bal < 0 THEN :revoperMinus ELSE :revoperPlus END AS CHAR(1)), 
                            sb.id, src.o_ordinalno, src.o_revseqno, src.o_revtime, src.o_distrrecid
                    FROM SubscriptionBalance sb
                    CROSS JOIN rev_distr_queue src
                    WHERE src.o_entryid = :entryid
                        ");
                // Applied after the final text is set and before the parameters below are created.
                m_schemaWisdom.FixParameterBinding(cmd);

                // Source entry whose distribution record, ordinal, revision sequence and time are
                // copied into each new row. With no matching entry the cross join is empty and
                // nothing is inserted.
                var prm = cmd.CreateParameter();
                prm.ParameterName = ":entryid";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) queueEntryId;
                cmd.Parameters.Add(prm);


                // Bounds all three subscription climbs, the link climb included.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":subshierarchytype";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) (int) subHierarchyType;
                cmd.Parameters.Add(prm);

                // Used only by the old and new parent walks; the climb from the link parent does
                // not go through the inheritance hierarchy.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":inherhierarchytype";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) (int) inheritanceHierarchyType;
                cmd.Parameters.Add(prm);

                // Parameters are added in a different order from the text and from the other
                // methods. Each name is added once, however often it occurs in the text.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":newparentguid";
                prm.DbType = System.Data.DbType.Binary;
                prm.Direction = ParameterMode.Input;
                prm.Value = newParentGuid.ToByteArray();
                cmd.Parameters.Add(prm);

                // Old parent side, tagged -1 in the balance.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":oldparentguid";
                prm.DbType = System.Data.DbType.Binary;
                prm.Direction = ParameterMode.Input;
                prm.Value = oldParentGuid.ToByteArray();
                cmd.Parameters.Add(prm);

                // If the link parent has no row of the subscription hierarchy type, the link climb
                // is empty and only the parent change moves the balances.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":linkparentguid";
                prm.DbType = System.Data.DbType.Binary;
                prm.Direction = ParameterMode.Input;
                prm.Value = linkParentGuid.ToByteArray();
                cmd.Parameters.Add(prm);

                // +1 for a link being made, -1 for one being removed. It is bound as Int32 and
                // cast to number in the SQL.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":lnkmode";
                prm.DbType = System.Data.DbType.Int32;
                prm.Direction = ParameterMode.Input;
                prm.Value = gotLinked ? 1 : -1;
                cmd.Parameters.Add(prm);


                // As with the other subscription-change methods, the task type is fixed rather
                // than copied from the source entry.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":processtype";
                prm.DbType = System.Data.DbType.String;
                prm.Direction = ParameterMode.Input;
                prm.Value = (DistributionQueueTaskType.SubscriptionChange).ToDbString();
                cmd.Parameters.Add(prm);

                // Link contributions use the same parent-changed origins as the parent sides, so
                // the inserted rows do not show whether a subscription changed through the link or
                // through the move.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":revoperPlus";
                prm.DbType = System.Data.DbType.String;
                prm.Direction = ParameterMode.Input;
                prm.Value = RevisionRecordOrigin.SubscriptionHierarchyParentChangedPlus.ToDbString();
                cmd.Parameters.Add(prm);

                // Chosen for every subscription whose combined balance is -2.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":revoperMinus";
                prm.DbType = System.Data.DbType.String;
                prm.Direction = ParameterMode.Input;
                prm.Value = RevisionRecordOrigin.SubscriptionHierarchyParentChangedMinus.ToDbString();
                cmd.Parameters.Add(prm);
                // Runs the insert; each row takes its own sequence value.
                cmd.ExecuteNonQuery();
            });
        }


        /// <summary>
        /// Enqueues one entry per distinct active subscription whose root object is the link parent
        /// or one of its ancestors in the subscription hierarchy. All entries share one sign: plus
        /// when gotLinked is true, minus otherwise. Nothing is weighed against a second side, so no
        /// entry cancels another. DISTINCT alone keeps a subscription reached twice from being
        /// enqueued twice.
        /// </summary>
        public void EnqueueSubscriptionChangeTasksFromSubscriptionLinkChange(IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType subHierarchyType, bool gotLinked, Guid linkParentGuid, HierarchyType inheritanceHierarchyType)
        {
            // One INSERT ... SELECT on the caller's connection, with no result read back.
            ScopedCommand.Process(connection, cmd =>
            {
                // The climb starts at the link parent. If the link parent has no row of the
                // subscription hierarchy type, the walk is empty and nothing is inserted.
                // SubscriptionBalance attaches the same :lnkmode to every subscription, so the
                // CASE below picks one origin for all rows of a call.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement(@"  
                    INSERT INTO rev_distr_queue 
                        (o_entryid, o_processtype, o_distrrecid, o_revoper, o_subscrid, o_ordinalno, o_revseqno, o_revtime, o_sourcerecord)
                    WITH 
                    SubsHierarchyClimb AS
                        (
                        SELECT h.o_parentguid par, h.o_objguid obj, LEVEL lev
                            FROM rev_curr_hierarchy h
                            START WITH h.o_hierarchytype = :subshierarchytype AND h.o_objguid = cast(:linkparentguid as RAW(16))
                            CONNECT BY PRIOR h.o_parentguid = h.o_objguid AND h.o_hierarchytype = :subshierarchytype
                        ),
                    Fork AS
                        (
                        SELECT 1 lev, 1 side FROM DUAL
                        UNION ALL
                        SELECT 1 lev, 2 side FROM DUAL
                        ),
                    SubsHierarchyWalk AS
                        (
                        SELECT CASE WHEN f.side = 2 THEN cl.obj ELSE cl.par END snode
                            FROM SubsHierarchyClimb cl
                            LEFT OUTER JOIN Fork f ON f.lev=cl.lev
                        ),
                    AllSubscriptions AS
                        (
                        SELECT DISTINCT s.o_subscrid id
                        FROM SubsHierarchyWalk hw 
                        JOIN rev_subscriber s ON hw.snode = s.o_rootobjguid
                        WHERE s.o_isactive = N'Y'
                        ),
                    SubscriptionBalance AS
                        (
                        SELECT s.id, cast(:lnkmode as number(20,0)) bal FROM AllSubscriptions s
                        )
                    SELECT  rev_object_id_seq.NEXTVAL, CAST(:processtype AS CHAR(1)), src.o_distrrecid, 
                            CAST(CASE WHEN sb.bal < 0 THEN :revoperMinus ELSE :revoperPlus END AS CHAR(1)), 
                            sb.id, src.o_ordinalno, src.o_revseqno, src.o_revtime, src.o_distrrecid
                    FROM SubscriptionBalance sb
                    CROSS JOIN rev_distr_queue src
                    WHERE src.o_entryid = :entryid
                        ");
                // Applied once the final text is set, before the parameters are added.
                m_schemaWisdom.FixParameterBinding(cmd);

                // Source entry supplying distribution record, ordinal, revision sequence and time.
                // An id with no entry makes the cross join empty.
                var prm = cmd.CreateParameter();
                prm.ParameterName = ":entryid";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) queueEntryId;
                cmd.Parameters.Add(prm);

                prm = cmd.CreateParameter();
                prm.ParameterName = ":objectguid";
                prm.DbType = System.Data.DbType.Binary;
                prm.Direction = ParameterMode.Input;
                prm.Value = objectGuid.ToByteArray();
                cmd.Parameters.Add(prm);

                // Bounds the climb from the link parent in both START WITH and CONNECT BY.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":subshierarchytype";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) (int) subHierarchyType;
                cmd.Parameters.Add(prm);

                prm = cmd.CreateParameter();
                prm.ParameterName = ":inherhierarchytype";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) (int) inheritanceHierarchyType;
                cmd.Parameters.Add(prm);

                // Start of the climb. The Fork join keeps the link parent itself in the walk, so a
                // subscription rooted exactly at it is included.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":linkparentguid";
                prm.DbType = System.Data.DbType.Binary;
                prm.Direction = ParameterMode.Input;
                prm.Value = linkParentGuid.ToByteArray();
                cmd.Parameters.Add(prm);

                // Sign of every inserted row: 1 makes the CASE take revoperPlus, -1 takes
                // revoperMinus.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":lnkmode";
                prm.DbType = System.Data.DbType.Int32;
                prm.Direction = ParameterMode.Input;
                prm.Value = gotLinked ? 1 : -1;
                cmd.Parameters.Add(prm);


                // Fixed SubscriptionChange task type for all inserted rows.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":processtype";
                prm.DbType = System.Data.DbType.String;
                prm.Direction = ParameterMode.Input;
                prm.Value = DistributionQueueTaskType.SubscriptionChange.ToDbString();
                cmd.Parameters.Add(prm);

                // Origin for every row when gotLinked is true.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":revoperPlus";
                prm.DbType = System.Data.DbType.String;
                prm.Direction = ParameterMode.Input;
                prm.Value = RevisionRecordOrigin.SubscriptionHierarchyParentChangedPlus.ToDbString();
                cmd.Parameters.Add(prm);

                // Origin for every row when gotLinked is false.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":revoperMinus";
                prm.DbType = System.Data.DbType.String;
                prm.Direction = ParameterMode.Input;
                prm.Value = RevisionRecordOrigin.SubscriptionHierarchyParentChangedMinus.ToDbString();
                cmd.Parameters.Add(prm);
                // Inserts one row per distinct subscription found, each with a fresh sequence id.
                cmd.ExecuteNonQuery();
            });

        }


        /// <summary>
        /// When old parent does not allow inheritance aggregation, resulting subscription changes for child objects
        /// are minus, etc.
        /// </summary>
        public void EnqueueSubscriptionChangeTasksFromParentChange(IScopedConnection connection, ulong sourceQueueEntryId, HierarchyType subHierarchyType, Guid oldParentGuid, Guid newParentGuid)
        {
            // Same plus/minus balance as the inheritance-aware overload, but the climbs start
            // straight at oldParentGuid and newParentGuid with no inheritance walk. Only
            // subscriptions rooted at a parent or at its subscription-hierarchy ancestors count.
            // Example: a subscription rooted at an ancestor shared by both parents is reached from
            // both sides, sums -1 + 1 = 0 and gets no entry. One rooted at the old parent itself
            // sums to -2 and gets a minus entry.
            ScopedCommand.Process(connection, cmd =>
            {
                // A parent with no row of the subscription hierarchy type gives an empty climb.
                // When the old parent has none, every subscription reached from the new parent
                // becomes a plus entry, and the reverse holds when the new parent has none.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement(@"
                        INSERT INTO rev_distr_queue 
                            (o_entryid, o_processtype, o_distrrecid, o_revoper, o_subscrid, o_ordinalno, o_revseqno, o_revtime, o_sourcerecord)
                            WITH
                                SubsHierarchyClimbOld AS
                                    (
                                    SELECT h.o_parentguid par, h.o_objguid obj, LEVEL lev
                                        FROM rev_curr_hierarchy h
                                        START WITH h.o_hierarchytype = :subshierarchytype AND h.o_objguid = cast(:oldparentguid as RAW(16))
                                        CONNECT BY PRIOR h.o_parentguid = h.o_objguid AND h.o_hierarchytype = :subshierarchytype
                                    ),
                                SubsHierarchyClimbNew AS
                                    (
                                    SELECT h.o_parentguid par, h.o_objguid obj, LEVEL lev
                                        FROM rev_curr_hierarchy h
                                        START WITH h.o_hierarchytype = :subshierarchytype AND h.o_objguid = cast(:newparentguid as RAW(16))
                                        CONNECT BY PRIOR h.o_parentguid = h.o_objguid AND h.o_hierarchytype = :subshierarchytype
                                    ),
                                SubsHierarchyClimb AS
                                    (
                                    SELECT cl.par, cl.obj, cl.lev, -1 bal FROM SubsHierarchyClimbOld cl
                                    UNION ALL
                                    SELECT cl.par, cl.obj, cl.lev, 1 bal FROM SubsHierarchyClimbNew cl
                                    ),
                                Fork AS
                                    (
                                    SELECT 1 lev, 1 side FROM DUAL
                                    UNION ALL
                                    SELECT 1 lev, 2 side FROM DUAL
                                    ),
                                SubsHierarchyWalk AS
                                    (
                                    SELECT CASE WHEN f.side = 2 THEN cl.obj ELSE cl.par END snode,
                                        cl.bal bal
                                        FROM SubsHierarchyClimb cl
                                        LEFT OUTER JOIN Fork f ON f.lev=cl.lev
                                    ),
                                AllSubscriptions AS
                                    (
                                    SELECT s.o_subscrid id, hw.bal hmode
                                    FROM SubsHierarchyWalk hw 
                                    JOIN rev_subscriber s ON hw.snode = s.o_rootobjguid
                                    WHERE s.o_isactive = N'Y'
                                    ),
                                SubscriptionBalance AS
                                    (
                                    SELECT s.id, MAX(s.hmode) + MIN(s.hmode) bal FROM AllSubscriptions s
                                    GROUP BY s.id
                                    HAVING MAX(s.hmode) + MIN(s.hmode) <> 0
                                    )
                            SELECT  rev_object_id_seq.NEXTVAL, CAST (:processtype AS CHAR(1)), src.o_distrrecid, 
                                    CAST (CASE WHEN sb.bal < 0 THEN :revoperMinus ELSE :revoperPlus END AS CHAR(1)), 
                                    sb.id, src.o_ordinalno, src.o_revseqno, src.o_revtime, src.o_distrrecid
                            FROM SubscriptionBalance sb
                            CROSS JOIN rev_distr_queue src
                            WHERE src.o_entryid = :entryid
                                ");
                // Applied after the final text is set and before parameters are added.
                m_schemaWisdom.FixParameterBinding(cmd);

                // Source entry copied into each inserted row. When no entry matches, the cross
                // join yields no rows.
                var prm = cmd.CreateParameter();
                prm.ParameterName = ":entryid";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) sourceQueueEntryId;
                cmd.Parameters.Add(prm);

                // Fixed SubscriptionChange task type.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":processtype";
                prm.DbType = System.Data.DbType.String;
                prm.Direction = ParameterMode.Input;
                prm.Value = DistributionQueueTaskType.SubscriptionChange.ToDbString();
                cmd.Parameters.Add(prm);

                // Used when only the new parent's climb reaches the subscription (balance +2).
                prm = cmd.CreateParameter();
                prm.ParameterName = ":revoperPlus";
                prm.DbType = System.Data.DbType.String;
                prm.Direction = ParameterMode.Input;
                prm.Value = RevisionRecordOrigin.SubscriptionHierarchyParentChangedPlus.ToDbString();
                cmd.Parameters.Add(prm);

                // Used when only the old parent's climb reaches the subscription (balance -2).
                prm = cmd.CreateParameter();
                prm.ParameterName = ":revoperMinus";
                prm.DbType = System.Data.DbType.String;
                prm.Direction = ParameterMode.Input;
                prm.Value = RevisionRecordOrigin.SubscriptionHierarchyParentChangedMinus.ToDbString();
                cmd.Parameters.Add(prm);

                // The single hierarchy type this overload needs; it bounds both climbs.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":subshierarchytype";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) (int) subHierarchyType;
                cmd.Parameters.Add(prm);

                // Drives the -1 side. The guid bytes must match the RAW(16) layout of o_objguid.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":oldparentguid";
                prm.DbType = System.Data.DbType.Binary;
                prm.Direction = ParameterMode.Input;
                prm.Value = oldParentGuid.ToByteArray();
                cmd.Parameters.Add(prm);

                // Drives the +1 side. Equal old and new parents cancel everywhere and insert
                // nothing.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":newparentguid";
                prm.DbType = System.Data.DbType.Binary;
                prm.Direction = ParameterMode.Input;
                prm.Value = newParentGuid.ToByteArray();
                cmd.Parameters.Add(prm);

                // Each inserted row takes its own rev_object_id_seq value.
                cmd.ExecuteNonQuery();
            });
        }




        /// <summary>
        /// Propagates subscription change task to all the children of the given folder or document.
        /// </summary>
        public void PropagateSubscriptionChangeTaskToDependants(IScopedConnection connection, ulong queueEntryId, HierarchyType hierarchyType, Guid parentGuid)
        {
            // Copies the source queue entry once for each direct child of parentGuid in the given
            // hierarchy, one level only, with no grandchildren. Task type, origin, subscription,
            // ordinal, revision sequence, time and o_sourcerecord are kept, and only the
            // distribution record is replaced by the child's. Example: a parent with three child
            // rows and one source entry gives three new rows, each with a fresh sequence id.
            ScopedCommand.Process(connection, cmd =>
            {
                // ChildObjects lists every hierarchy row of the given type whose parent is
                // parentGuid. With no children, nothing is inserted.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement(
                    @"   INSERT INTO rev_distr_queue 
                                            (o_entryid, o_processtype, o_distrrecid, o_revoper, o_subscrid, o_ordinalno, o_revseqno, o_revtime, o_sourcerecord)
                                        WITH ChildObjects AS
                                            (
                                            SELECT h.o_objguid childGuid, h.o_distrrecid recid
                                            FROM rev_curr_hierarchy h
                                            WHERE h.o_parentguid = :parentguid AND h.o_hierarchytype = :hierarchytype
                                            )
                                        SELECT rev_object_id_seq.NEXTVAL, src.o_processtype, cr.recid, src.o_revoper, src.o_subscrid, src.o_ordinalno, src.o_revseqno, src.o_revtime, src.o_sourcerecord
                                        FROM ChildObjects cr
                                        CROSS JOIN rev_distr_queue src
                                        WHERE src.o_entryid = :entryid
                                    "
                    );

                // Applied once the final text is set, before parameters are added.
                m_schemaWisdom.FixParameterBinding(cmd);

                // Entry being copied. An id with no entry makes the cross join empty.
                var prm = cmd.CreateParameter();
                prm.ParameterName = ":entryid";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) queueEntryId;
                cmd.Parameters.Add(prm);

                // Keeps the child lookup inside one hierarchy type.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":hierarchytype";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) (int) hierarchyType;
                cmd.Parameters.Add(prm);

                // Compared with o_parentguid, so the rows found are children of this guid, not the
                // guid itself.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":parentguid";
                prm.DbType = System.Data.DbType.Binary;
                prm.Direction = ParameterMode.Input;
                prm.Value = parentGuid.ToByteArray();
                cmd.Parameters.Add(prm);


                // Inserts one row per child, each with a new sequence id.
                cmd.ExecuteNonQuery();
            });

        }



        /// <summary>
        /// Propagates "get referenced" task to all the children of the given folder or document.
        /// Revision is pushed only to subscriptions that have these objects on hierarchy root.
        /// </summary>
        /// <param name="sourceQueueEntryId">ID of the source entry in the queue</param>
        public void EnqueueGetReferencedTaskToDependants(IScopedConnection connection, ulong sourceQueueEntryId, HierarchyType hierarchyType, Guid parentGuid, UInt64 subscription)
        {
            // Creates a GetReferenced entry for each direct child of parentGuid. All of them go to
            // the one subscription passed in, not to the source entry's subscription. Only
            // ordinal, revision sequence and time come from the source entry, and o_sourcerecord
            // is set to 0 instead of a record id.
            ScopedCommand.Process(connection, cmd =>
            {
                // The task type is SubscriptionChange, while the origin column carries the
                // GetReferenced value, bound under the name :revoperPlus. A parent with no
                // children of the given type inserts nothing.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement(
                    @"   
                                INSERT INTO rev_distr_queue 
                                    (o_entryid, o_processtype, o_distrrecid, o_revoper, o_subscrid, o_ordinalno, o_revseqno, o_revtime, o_sourcerecord)
                                WITH ChildObjects AS
                                            (
                                            SELECT h.o_objguid childGuid, h.o_distrrecid recid
                                            FROM rev_curr_hierarchy h
                                            WHERE h.o_parentguid = :parentguid and h.o_hierarchytype = :hierarchytype
                                            )
                                SELECT  rev_object_id_seq.NEXTVAL, CAST(:processtype AS CHAR(1)), cr.recid, 
                                        CAST(:revoperPlus AS CHAR(1)), 
                                        :subscription, src.o_ordinalno, src.o_revseqno, src.o_revtime, 0
                                FROM ChildObjects cr
                                        CROSS JOIN rev_distr_queue src
                                WHERE src.o_entryid = :entryid
                                "
                    );

                // Applied after the final text is set and before parameters are added.
                m_schemaWisdom.FixParameterBinding(cmd);

                // Source entry supplying ordinal, revision sequence and time. An id with no entry
                // inserts nothing.
                var prm = cmd.CreateParameter();
                prm.ParameterName = ":entryid";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) sourceQueueEntryId;
                cmd.Parameters.Add(prm);

                // Fixed SubscriptionChange task type.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":processtype";
                prm.DbType = System.Data.DbType.String;
                prm.Direction = ParameterMode.Input;
                prm.Value = DistributionQueueTaskType.SubscriptionChange.ToDbString();
                cmd.Parameters.Add(prm);

                // Despite the name, this carries the GetReferenced origin, used for every inserted
                // row.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":revoperPlus";
                prm.DbType = System.Data.DbType.String;
                prm.Direction = ParameterMode.Input;
                prm.Value = RevisionRecordOrigin.GetReferenced.ToDbString();
                cmd.Parameters.Add(prm);

                // Limits the children found to this hierarchy type.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":hierarchytype";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) (int) hierarchyType;
                cmd.Parameters.Add(prm);

                // Compared with o_parentguid, so rows are made for the children only.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":parentguid";
                prm.DbType = System.Data.DbType.Binary;
                prm.Direction = ParameterMode.Input;
                prm.Value = parentGuid.ToByteArray();
                cmd.Parameters.Add(prm);

                // The ulong is widened to decimal and written to o_subscrid as given for every
                // inserted row.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":subscription";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) subscription;
                cmd.Parameters.Add(prm);
                // Inserts one row per child, each with a fresh sequence id.
                cmd.ExecuteNonQuery();
            });
        }



        /// <summary>
        /// Propagates subscription change task to a specified folder or document.
        /// </summary>
        public void PropagateSubscriptionChangeTaskToAnotherObject(IScopedConnection connection, ulong queueEntryId, HierarchyType hierarchyType, Guid objectGuid)
        {
            // Copies the source entry onto the object itself rather than onto its children. One
            // new row is made per hierarchy row of the given type whose o_objguid is objectGuid,
            // taking that row's distribution record and copying everything else from the source
            // entry. An object with no such row gets nothing; one with two such rows gets two
            // entries.
            ScopedCommand.Process(connection, cmd =>
            {
                // Objects matches o_objguid against the value bound as :parentguid, so the name
                // refers to the object itself here.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement(
                    @"   INSERT INTO rev_distr_queue 
                                            (o_entryid, o_processtype, o_distrrecid, o_revoper, o_subscrid, o_ordinalno, o_revseqno, o_revtime, o_sourcerecord)
                                        WITH Objects AS
                                            (
                                            select h.o_objguid childGuid, h.o_distrrecid recid
                                            from rev_curr_hierarchy h
                                            where h.o_objguid = :parentguid and h.o_hierarchytype = :hierarchytype
                                            )
                                        SELECT rev_object_id_seq.NEXTVAL, src.o_processtype, cr.recid, src.o_revoper, src.o_subscrid, src.o_ordinalno, src.o_revseqno, src.o_revtime, src.o_sourcerecord
                                        FROM Objects cr
                                        CROSS JOIN rev_distr_queue src
                                        WHERE src.o_entryid = :entryid
                                    "
                    );

                // Applied once the final text is set and before parameters are added.
                m_schemaWisdom.FixParameterBinding(cmd);

                // Entry being copied. An id with no entry makes the cross join empty.
                var prm = cmd.CreateParameter();
                prm.ParameterName = ":entryid";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) queueEntryId;
                cmd.Parameters.Add(prm);

                // Only hierarchy rows of this type are copied to.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":hierarchytype";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) (int) hierarchyType;
                cmd.Parameters.Add(prm);

                // objectGuid is bound under the name :parentguid because the text uses that name.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":parentguid";
                prm.DbType = System.Data.DbType.Binary;
                prm.Direction = ParameterMode.Input;
                prm.Value = objectGuid.ToByteArray();
                cmd.Parameters.Add(prm);


                // Inserts one row per matching hierarchy row, each with its own sequence id.
                cmd.ExecuteNonQuery();
            });

        }



        /// <summary>
        /// Propagates "get referenced" task to a specified folder or document.
        /// Revision is pushed only to subscriptions that have this object on hierarchy root.
        /// </summary>
        /// <param name="sourceQueueEntryId">ID of the source entry in the queue</param>
        public void EnqueueGetReferencedTaskToObject(IScopedConnection connection, ulong sourceQueueEntryId, HierarchyType hierarchyType, Guid objectGuid, UInt64 subscription)
        {
            // Like the dependants variant, but it targets the object's own hierarchy rows of the
            // given type. Each matching row gets a GetReferenced entry for the given subscription,
            // with ordinal, revision sequence and time from the source entry and o_sourcerecord
            // set to 0.
            ScopedCommand.Process(connection, cmd =>
            {
                // Objects selects the rows whose o_objguid equals the object, not its children. No
                // matching row means no insert.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement(
                    @"   
                                INSERT INTO rev_distr_queue 
                                    (o_entryid, o_processtype, o_distrrecid, o_revoper, o_subscrid, o_ordinalno, o_revseqno, o_revtime, o_sourcerecord)
                                WITH Objects AS
                                            (
                                            SELECT h.o_objguid childGuid, h.o_distrrecid recid
                                            FROM rev_curr_hierarchy h
                                            WHERE h.o_objguid = :objectguid AND h.o_hierarchytype = :hierarchytype
                                            )
                                SELECT  rev_object_id_seq.NEXTVAL, CAST(:processtype AS CHAR(1)), cr.recid, 
                                        CAST(:revoperPlus AS CHAR(1)), 
                                        :subscription, src.o_ordinalno, src.o_revseqno, src.o_revtime, 0
                                FROM Objects cr
                                        CROSS JOIN rev_distr_queue src
                                WHERE src.o_entryid = :entryid
                                    "
                    );

                // Applied after the final text is set and before parameters are added.
                m_schemaWisdom.FixParameterBinding(cmd);

                // Source entry supplying ordinal, revision sequence and time. An id with no entry
                // inserts nothing.
                var prm = cmd.CreateParameter();
                prm.ParameterName = ":entryid";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) sourceQueueEntryId;
                cmd.Parameters.Add(prm);

                // Fixed SubscriptionChange task type, as in every other method here.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":processtype";
                prm.DbType = System.Data.DbType.String;
                prm.Direction = ParameterMode.Input;
                prm.Value = DistributionQueueTaskType.SubscriptionChange.ToDbString();
                cmd.Parameters.Add(prm);

                // Carries the GetReferenced origin under the name :revoperPlus.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":revoperPlus";
                prm.DbType = System.Data.DbType.String;
                prm.Direction = ParameterMode.Input;
                prm.Value = RevisionRecordOrigin.GetReferenced.ToDbString();
                cmd.Parameters.Add(prm);

                // Restricts the object's rows to this hierarchy type.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":hierarchytype";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) (int) hierarchyType;
                cmd.Parameters.Add(prm);

                // Compared with o_objguid, so only the object's own rows are used.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":objectguid";
                prm.DbType = System.Data.DbType.Binary;
                prm.Direction = ParameterMode.Input;
                prm.Value = objectGuid.ToByteArray();
                cmd.Parameters.Add(prm);

                // The ulong is widened to decimal and written to o_subscrid unchanged.
                prm = cmd.CreateParameter();
                prm.ParameterName = ":subscription";
                prm.Direction = ParameterMode.Input;
                prm.Value = (decimal) subscription;
                cmd.Parameters.Add(prm);
                // Inserts one row per matching hierarchy row, each with a fresh sequence id.
                cmd.ExecuteNonQuery();
            });

        }
    }
}
