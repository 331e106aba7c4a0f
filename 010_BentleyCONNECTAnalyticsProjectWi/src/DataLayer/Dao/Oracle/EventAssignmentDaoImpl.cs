/*
 * Stores and derives event-assignment rows in the Oracle table rev_event_assgnmt. Each row ties a
 * distribution record to a subscription and carries a published flag, an origin code, a source
 * record, a source revision and a timestamp. New rows come from three kinds of statement: a plain
 * insert, a conditional PL/SQL insert, or MERGE and BULK COLLECT statements. The last kind copy
 * one rev_distr_queue entry to every active subscriber reached by walking rev_curr_hierarchy
 * upward. The MERGE and NOT EXISTS filters match on the triple (distribution record, source
 * record, subscription), so running a derivation again adds nothing that is already there. Every
 * read, including rows handed back through a PL/SQL ref cursor, ends in Select, which builds
 * entries through EventAssignmentDaoEntryFactory. SetPublished, PurgePublishedEventsNotInQueue and
 * MoveEventsToAnotherSubscription handle the later life of a row, and every method shares the
 * single m_schemaWisdom instance.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils;
using Bentley.CONNECT.Analytics.UploadClient;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.Oracle
    {
    /// <summary>
    /// Oracle implementation of IEventAssignmentDao. Its only state is m_schemaWisdom. Each method
    /// runs on the caller's IScopedConnection through ScopedCommand.Process, which hands the lambda
    /// a command and returns whatever the lambda returns.
    /// </summary>
    internal class EventAssignmentDaoImpl : IEventAssignmentDao
        {
        /// <summary>
        /// Inserts exactly one row built from the caller's values and returns the event id that
        /// rev_object_id_seq assigned to it. The statement does no existence check, unlike the
        /// MERGE-based derivations, so two calls with the same record, source record and
        /// subscription give two rows.
        /// </summary>
        public UInt64 RecordEvent (IScopedConnection connection, UInt64 distRecordId, UInt64 subscrId, bool ispublished, RevisionRecordOrigin eventorigin, UInt64 sourcerecord, 
            UInt64 sourcerevision, UtcDateTime eventtimestamp)
            {
            return ScopedCommand.Process (connection, cmd =>
                {
                // RETURNING ... INTO copies the sequence value taken for o_eventid into the
                // :eventid output parameter, so the id is read back without a second query.
                cmd.CommandText = @"
                    INSERT INTO rev_event_assgnmt ( o_eventid, o_distrrecid, o_subscrid, o_ispublished, o_eventorigin, o_sourcerecord, o_sourcerevision, o_eventtimestamp ) 
                    VALUES (rev_object_id_seq.NEXTVAL, :distrrecid, :subscr, :ispublished, :eventorigin, :sourcerecord, :sourcerevision, :eventtimestamp)
                    RETURNING o_eventid INTO :eventid";

                var param = cmd.CreateParameter ();
                param.ParameterName = ":distrrecid";
                param.Direction = ParameterDirection.Input;
                // UInt64 converts to decimal exactly over its whole range, so ids above
                // Int64.MaxValue still bind as Oracle numbers without loss.
                param.Value = (decimal) distRecordId;
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":subscr";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) subscrId;
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":ispublished";
                param.DbType = DbType.String;
                param.Direction = ParameterDirection.Input;
                // The flag is stored as a one-character 'Y' or 'N'. ConstructFromCurrentRow maps
                // it back by comparing with "Y" while ignoring case, so any other stored value
                // reads as unpublished.
                param.Value = ispublished ? "Y" : "N";
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":eventorigin";
                param.DbType = DbType.String;
                param.Direction = ParameterDirection.Input;
                // The origin enum is stored in its database string form. ConstructFromCurrentRow
                // turns it back through the reader's GetEventOrigin helper, so the two conversions
                // must stay in step.
                param.Value = eventorigin.ToDbString ();
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":sourcerecord";
                param.Direction = ParameterDirection.Input;
                // A source record of 0 is the value that RecordSubscriptionEvent and the
                // "unaffected" and donor derivations write and test for. A row inserted here with
                // 0 therefore counts as present in their existence checks.
                param.Value = (decimal) sourcerecord;
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":sourcerevision";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) sourcerevision;
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":eventtimestamp";
                param.DbType = DbType.DateTime;
                param.Direction = ParameterDirection.Input;
                // The timestamp is bound as a DateTime taken from the wrapper's Value, so the
                // column receives whatever instant the caller's UtcDateTime holds, with no
                // conversion here.
                param.Value = eventtimestamp.Value;
                cmd.Parameters.Add (param);

                // The output parameter has no value before execution. DbType.Decimal matches the
                // numeric id that the RETURNING clause writes into it.
                var idpar = cmd.CreateParameter ();
                idpar.ParameterName = ":eventid";
                idpar.Direction = ParameterDirection.Output;
                idpar.DbType = DbType.Decimal;
                cmd.Parameters.Add (idpar);

                // Output parameters are filled only once ExecuteNonQuery has run, so idpar.Value
                // must not be read before this call.
                cmd.ExecuteNonQuery ();

                // (decimal) here is an unboxing cast, so the provider must hand back a boxed
                // decimal or an InvalidCastException follows. The explicit conversion to UInt64
                // then throws OverflowException for a negative value.
                return (UInt64) (decimal) idpar.Value;
                });
            }

        /// <summary>
        /// Dialect helper fetched once per DAO instance for the Oracle database type. The methods
        /// pass statement text through FinalProcessStatement, call FixParameterBinding on many
        /// commands before adding parameters, and use AddCursorParam in SelectViaCursor.
        /// </summary>
        private readonly ISchemaWisdom m_schemaWisdom = SchemaWisdomFactory.GetWisdom (Dto.DatabaseType.Oracle);

        /// <summary>
        /// Makes sure a subscription-level event row exists for one distribution record and
        /// subscription. Such a row has source record 0, is unpublished, carries origin code 'S',
        /// takes its revision from rev_record_package.get_next_rev() and is stamped with the
        /// current UTC time. Returns the new event id, or null when such a row was already present.
        /// </summary>
        public UInt64? RecordSubscriptionEvent (IScopedConnection connection, UInt64 distRecordId, UInt64 subscrId)
            {
            return ScopedCommand.Process (connection, cmd =>
                {
                // A PL/SQL block first sets haveit by testing for a row with o_sourcerecord = 0
                // for the pair, and only when it is 'N' runs the insert. When a row exists,
                // nothing is inserted and :eventid is never assigned.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement (@"
                    DECLARE
                        haveit CHAR(1);
                    BEGIN
                        SELECT CASE WHEN EXISTS (SELECT NULL FROM rev_event_assgnmt WHERE o_distrrecid = :distrrecid AND o_sourcerecord = 0 AND o_subscrid = :subscr) 
                                THEN 'Y' ELSE 'N' END INTO haveit FROM DUAL;
                        IF haveit = 'N' THEN
                            INSERT INTO rev_event_assgnmt (o_eventid, o_distrrecid, o_subscrid, o_ispublished, o_eventorigin, o_sourcerecord, o_sourcerevision, o_eventtimestamp)
                            VALUES (rev_object_id_seq.NEXTVAL, :distrrecid, :subscr, N'N', N'S', 0, rev_record_package.get_next_rev(), SYS_EXTRACT_UTC(SYSTIMESTAMP))
                            RETURNING o_eventid INTO :eventid;
                        END IF;
                    END;");

                // FixParameterBinding is called before any parameter is added, so it works on the
                // command with its text already set and an empty parameter list.
                m_schemaWisdom.FixParameterBinding (cmd);

                var param = cmd.CreateParameter ();
                param.ParameterName = ":distrrecid";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) distRecordId;
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":subscr";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) subscrId;
                cmd.Parameters.Add (param);

                // If the IF branch is skipped, nothing writes :eventid and the parameter comes
                // back as DBNull.Value, which the return statement below handles.
                var idpar = cmd.CreateParameter ();
                idpar.ParameterName = ":eventid";
                idpar.Direction = ParameterDirection.Output;
                idpar.DbType = DbType.Decimal;
                cmd.Parameters.Add (idpar);

                cmd.ExecuteNonQuery ();


                // Example: the first call for record 7 and subscription 3 inserts a row and
                // returns its sequence id, say 501. A second call with the same arguments finds
                // that row, skips the insert and returns null.
                return idpar.Value == DBNull.Value ? null : (UInt64?) (decimal) idpar.Value;
                });
            }

        /// <summary>
        /// Returns every assignment row for one distribution record, across all subscriptions and
        /// both published states. The list is ordered by source revision, and rows with the same
        /// revision are ordered by event id. An unknown record gives an empty list.
        /// </summary>
        public List<EventAssignmentDaoEntry> SelectAssignments (IScopedConnection connection, UInt64 distRecordId)
            {
            return ScopedCommand.Process (connection, cmd =>
                {
                cmd.CommandText = @"
                    SELECT o_eventid, o_distrrecid, o_subscrid, o_ispublished, o_eventorigin,
                           o_sourcerecord, o_sourcerevision, o_eventtimestamp
                    FROM rev_event_assgnmt 
                    WHERE o_distrrecid = :distRecordId
                    ORDER BY o_sourcerevision ASC, o_eventid ASC";
                var param = cmd.CreateParameter();
                param.ParameterName = ":distRecordId";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) distRecordId;
                cmd.Parameters.Add(param);

                // Select runs the reader and maps each row through EventAssignmentDaoEntryFactory,
                // the same path used by every other read in this class.
                return Select(cmd);
                });
            }

        /// <summary>
        /// Loads one row by event id. It returns null when no row has that id, and SingleOrDefault
        /// throws InvalidOperationException if more than one does.
        /// </summary>
        public EventAssignmentDaoEntry LoadEntryById (IScopedConnection connection, ulong eventId)
            {
            return ScopedCommand.Process (connection, cmd =>
                {
                cmd.CommandText = @"
                    SELECT o_eventid, o_distrrecid, o_subscrid, o_ispublished, o_eventorigin,
                           o_sourcerecord, o_sourcerevision, o_eventtimestamp
                    FROM rev_event_assgnmt 
                    WHERE o_eventid = :eventid";

                var param = cmd.CreateParameter ();
                param.ParameterName = ":eventid";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) eventId;
                cmd.Parameters.Add (param);

                // The WHERE clause filters on the event id alone, so the list Select returns is
                // expected to hold zero or one entry.
                return Select (cmd).SingleOrDefault();
                });
            }

        /// <summary>
        /// Copies one rev_distr_queue entry into rev_event_assgnmt for the queue row's own
        /// distribution record and subscription. A row is inserted only when no row with that
        /// record, source record and subscription exists. If the queue id is unknown, the source
        /// set is empty and nothing happens.
        /// </summary>
        public void DeriveFromSubscriptionChangeTask (IScopedConnection connection, ulong queueEntryId)
            {
            ScopedCommand.Process (connection, cmd =>
                {
                // The queue's o_revoper becomes the event origin, o_revseqno the source revision
                // and o_revtime the timestamp. o_ispublished is fixed at 'N', so every derived row
                // starts unpublished.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement (@"
                    MERGE INTO rev_event_assgnmt target 
                    USING (
                            SELECT dq.o_distrrecid o_distrrecid, dq.o_subscrid o_subscrid, N'N' o_ispublished, dq.o_revoper o_eventorigin, 
                                   dq.o_sourcerecord o_sourcerecord, dq.o_revseqno o_sourcerevision, dq.o_revtime o_eventtimestamp
                            FROM rev_distr_queue dq
                            WHERE dq.o_entryid = :queueEntryId
                            ) source
                     ON (target.o_distrrecid = source.o_distrrecid and target.o_sourcerecord = source.o_sourcerecord and target.o_subscrid = source.o_subscrid)
                     WHEN NOT MATCHED THEN 
                        INSERT ( o_eventid, o_distrrecid, o_subscrid, o_ispublished, o_eventorigin, o_sourcerecord, o_sourcerevision, o_eventtimestamp ) 
                        VALUES ( rev_object_id_seq.NEXTVAL, source.o_distrrecid, source.o_subscrid, source.o_ispublished, source.o_eventorigin, source.o_sourcerecord, source.o_sourcerevision, source.o_eventtimestamp)
                        ");

                m_schemaWisdom.FixParameterBinding (cmd);

                var param = cmd.CreateParameter ();
                param.ParameterName = ":queueEntryId";
                param.Direction = ParameterDirection.Input;
                // The queue entry id is the only input. Every other value in the inserted row
                // comes from the queue row itself.
                param.Value = (decimal) queueEntryId;
                cmd.Parameters.Add (param);

                cmd.ExecuteNonQuery ();
                });
            }

        /// <summary>
        /// Like DeriveFromSubscriptionChangeTask, but it also writes the same event for every
        /// distribution record that rev_curr_hierarchy lists as a direct child of parentGuid under
        /// hierarchyType. Rows whose record, source record and subscription triple already exists
        /// are skipped one by one.
        /// </summary>
        public void DeriveFromSubscriptionChangeTaskOntoSelfAndChildren (IScopedConnection connection, ulong queueEntryId, Guid parentGuid, HierarchyType hierarchyType)
            {
            ScopedCommand.Process (connection, cmd =>
                {
                // The CROSS JOIN pairs the queue row with a set that holds one NULL plus each
                // child's o_distrrecid. COALESCE turns the NULL row back into the queue's own
                // record. Example: a parent with two children yields three source rows, the queue
                // record plus child A and child B, all with the queue row's subscription, origin,
                // revision and timestamp.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement (@"
                    MERGE INTO rev_event_assgnmt target 
                    using (
                            SELECT COALESCE(ids.o_distrrecid, dq.o_distrrecid) o_distrrecid, dq.o_subscrid o_subscrid, N'N' o_ispublished, 
                                            dq.o_revoper o_eventorigin, dq.o_sourcerecord o_sourcerecord, dq.o_revseqno o_sourcerevision, dq.o_revtime o_eventtimestamp
                            FROM rev_distr_queue dq
                            CROSS JOIN 
                                 (select NULL o_distrrecid FROM DUAL
                                  UNION ALL
                                  SELECT h.o_distrrecid
                                  FROM rev_curr_hierarchy h
                                  WHERE h.o_parentguid = :parentGuid AND h.o_hierarchytype = :hierarchytype
                                 ) ids
                            WHERE dq.o_entryid = :queueEntryId
                            ) source
                    ON (target.o_distrrecid = source.o_distrrecid and target.o_sourcerecord = source.o_sourcerecord and target.o_subscrid = source.o_subscrid)
                    WHEN NOT MATCHED THEN 
                        INSERT ( o_eventid, o_distrrecid, o_subscrid, o_ispublished, o_eventorigin, o_sourcerecord, o_sourcerevision, o_eventtimestamp )
                        VALUES ( rev_object_id_seq.NEXTVAL, source.o_distrrecid, source.o_subscrid, source.o_ispublished, source.o_eventorigin, source.o_sourcerecord, source.o_sourcerevision, source.o_eventtimestamp)
                        ");

                m_schemaWisdom.FixParameterBinding (cmd);

                var param = cmd.CreateParameter ();
                param.ParameterName = ":queueEntryId";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) queueEntryId;
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":parentGuid";
                // Guid.ToByteArray puts the first three fields in little-endian order. The guid
                // columns of rev_curr_hierarchy must hold that same 16-byte form for the
                // comparison to match.
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = parentGuid.ToByteArray();
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter();
                param.ParameterName = ":hierarchytype";
                param.Direction = ParameterDirection.Input;
                // The enum goes through Int32 to decimal so that it binds as an Oracle number
                // compared against o_hierarchytype.
                param.Value = (decimal) (Int32) hierarchyType;
                cmd.Parameters.Add(param);

                cmd.ExecuteNonQuery ();
                });
            }

        /// <summary>
        /// Writes the queue entry's event onto the distribution record of each rev_curr_hierarchy
        /// row whose object guid is objectGuid under hierarchyType, instead of onto the queue row's
        /// own record. If no such row exists, nothing is inserted.
        /// </summary>
        public void DeriveFromSubscriptionChangeTaskOntoObject (IScopedConnection connection, ulong queueEntryId, Guid objectGuid,
            HierarchyType hierarchyType)
            {
            ScopedCommand.Process (connection, cmd =>
                {
                // The CROSS JOIN combined with the WHERE filters gives one source row per matching
                // hierarchy row. The subscription, origin, source record, revision and time still
                // come from the queue entry.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement (@"
                    MERGE INTO rev_event_assgnmt target 
                    USING (
                            SELECT h.o_distrrecid o_distrrecid, dq.o_subscrid o_subscrid, N'N' o_ispublished, dq.o_revoper o_eventorigin, 
                                   dq.o_sourcerecord o_sourcerecord, dq.o_revseqno o_sourcerevision, dq.o_revtime o_eventtimestamp
                            FROM rev_distr_queue dq
                            CROSS JOIN rev_curr_hierarchy h
                            WHERE dq.o_entryid = :queueEntryId
                            AND h.o_objguid = :parentGuid AND h.o_hierarchytype = :hierarchytype
                            ) source
                        ON (target.o_distrrecid = source.o_distrrecid and target.o_sourcerecord = source.o_sourcerecord and target.o_subscrid = source.o_subscrid)
                    WHEN NOT MATCHED THEN 
                        INSERT ( o_eventid, o_distrrecid, o_subscrid, o_ispublished, o_eventorigin, o_sourcerecord, o_sourcerevision, o_eventtimestamp )
                        VALUES ( rev_object_id_seq.NEXTVAL, source.o_distrrecid, source.o_subscrid, source.o_ispublished, source.o_eventorigin, source.o_sourcerecord, source.o_sourcerevision, source.o_eventtimestamp)
                        ");

                m_schemaWisdom.FixParameterBinding (cmd);

                var param = cmd.CreateParameter ();
                param.ParameterName = ":queueEntryId";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) queueEntryId;
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                // The bind name is :parentGuid, but it carries objectGuid and is compared with
                // h.o_objguid in the SQL.
                param.ParameterName = ":parentGuid";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = objectGuid.ToByteArray ();
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":hierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) (Int32) hierarchyType;
                cmd.Parameters.Add (param);

                cmd.ExecuteNonQuery ();
                });
            }

        public List<EventAssignmentDaoEntry> DeriveFromCurrentHierachyOfChildren (IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType ownHierarchyType, HierarchyType subscriptionHierarchyType)
            {
            throw new NotSupportedException();
            }

        /// <summary>
        /// Finds the active subscriptions that reach the direct children of objectGuid but have no
        /// event yet for the queue entry's record and source record. It creates those events and
        /// returns them as entries. Subscriptions are found by climbing first the inheritance
        /// hierarchy and then the subscription hierarchy.
        /// </summary>
        public List<EventAssignmentDaoEntry> DeriveFromCurrentHierachyOfChildren (IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType ownHierarchyType,
            HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType)
            {
            return ScopedCommand.Process (connection, cmd =>
                {
                // Children holds the direct child guids under ownHierarchytype. InherHierarchyWalk
                // adds every ancestor of those children along the inheritance type.
                // SubsHierarchyWalk climbs the subscription type from those nodes and keeps the
                // object guid of each row it visits. DistinctSubscriptions keeps the active
                // subscribers rooted at any of those guids. The surviving pairs are collected into
                // missed_events and handed to rev_record_package.create_events_get_cursor, whose
                // cursor is returned through :ret_cursor.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement (@"
                        DECLARE
                            missed_events rev_event_assgnmt_tt;
                        BEGIN
                        WITH Children AS
                            (
                            SELECT h.o_objguid childGuid
                                FROM rev_curr_hierarchy h 
                                WHERE h.o_parentguid = cast(:parentGuid as RAW(16)) AND h.o_hierarchytype = :ownHierarchytype
                            ),
                        InherHierarchyWalk AS
                            (
                            SELECT childGuid node FROM Children 
                            UNION ALL
                            SELECT h.o_parentguid node
                                FROM rev_curr_hierarchy h 
                                START WITH h.o_hierarchytype = :inherhierarchytype AND h.o_objguid IN (SELECT childGuid FROM Children)
                                CONNECT BY PRIOR h.o_parentguid = h.o_objguid AND h.o_hierarchytype = :inherhierarchytype
                            ),
                        SubsHierarchyWalk AS
                            (
                            SELECT h.o_objguid parentGuid
                                FROM rev_curr_hierarchy h
                                START WITH h.o_hierarchytype = :subshierarchytype AND h.o_objguid IN (SELECT node FROM InherHierarchyWalk) 
                                CONNECT BY PRIOR h.o_parentguid = h.o_objguid AND h.o_hierarchytype = :subshierarchytype
                            ),
                        DistinctSubscriptions AS
                            (
                            SELECT DISTINCT s.o_subscrid id
                                FROM SubsHierarchyWalk h
                                JOIN rev_subscriber s ON h.parentGuid = s.o_rootobjguid
                                WHERE s.o_isactive = N'Y'
                            )
                        SELECT rev_event_assgnmt_t (rev_object_id_seq.NEXTVAL, dq.o_distrrecid, ds.id, N'N', dq.o_revoper, dq.o_sourcerecord, dq.o_revseqno, dq.o_revtime)
                               BULK COLLECT INTO missed_events
                        FROM DistinctSubscriptions ds
                        CROSS JOIN rev_distr_queue dq
                        WHERE dq.o_entryid = :queueEntryId
                        AND NOT EXISTS (SELECT NULL FROM rev_event_assgnmt t WHERE t.o_distrrecid = dq.o_distrrecid AND t.o_sourcerecord = dq.o_sourcerecord and t.o_subscrid = ds.id);
                        
                        :ret_cursor := rev_record_package.create_events_get_cursor(missed_events);
                        END;");

                // FixParameterBinding runs before the inputs are added. The :ret_cursor output is
                // added last, inside SelectViaCursor.
                m_schemaWisdom.FixParameterBinding(cmd);

                var param = cmd.CreateParameter();
                param.ParameterName = ":queueEntryId";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) queueEntryId;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":parentGuid";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                // The same bytes are compared as RAW(16) with o_parentguid. The SQL casts the bind
                // explicitly so the comparison is between raw values.
                param.Value = objectGuid.ToByteArray();
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":ownHierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)(Int32)ownHierarchyType;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":subshierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)(Int32)subHierarchyType;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":inherhierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)(Int32)inheritanceHierarchyType;
                cmd.Parameters.Add(param);

                // Reads the rows that come back through the ref cursor. When every reachable
                // subscription already has the event, missed_events is empty and the method
                // returns whatever that cursor yields for an empty collection.
                return SelectViaCursor(cmd);
                });
            }

        public List<EventAssignmentDaoEntry> DeriveFromCurrentHierachyOfDescendants (IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType ownHierarchyType, HierarchyType subscriptionHierarchyType)
            {
            throw new NotSupportedException ();
            }

        /// <summary>
        /// Same as the Children overload, except that the start set is every descendant of
        /// objectGuid under ownHierarchyType rather than only the direct children. Subscriptions
        /// are also matched on the parent guids met while climbing, not only on the object guids.
        /// </summary>
        public List<EventAssignmentDaoEntry> DeriveFromCurrentHierachyOfDescendants (IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType ownHierarchyType,
            HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType)
            {
            return ScopedCommand.Process (connection, cmd =>
                {
                // DescendantWalk goes down with CONNECT BY PRIOR o_objguid = o_parentguid. The
                // subscription climb records parent, object and LEVEL. Fork has two rows, both at
                // level 1. The LEFT JOIN therefore emits each level-1 row twice, once as its
                // object and once as its parent, while deeper rows find no Fork row and emit only
                // their parent. Example: the climb X->P->R gives (P,X,1) and (R,P,2), so the walk
                // yields X, P and R.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement (@"
                DECLARE
                    missed_events rev_event_assgnmt_tt;
                BEGIN
                    WITH DescendantWalk AS
                        (
                        SELECT h.o_objguid childGuid
                            FROM rev_curr_hierarchy h 
                            START WITH h.o_parentguid = cast(:parentGuid AS RAW(16)) AND h.o_hierarchytype = :ownHierarchytype
                            CONNECT BY PRIOR h.o_objguid = h.o_parentguid AND h.o_hierarchytype = :ownHierarchytype
                        ),
                    InherHierarchyWalk AS
                        (
                        SELECT childGuid node FROM DescendantWalk 
                        UNION ALL
                        SELECT h.o_parentguid node
                            FROM rev_curr_hierarchy h 
                            START WITH h.o_hierarchytype = :inherhierarchytype AND h.o_objguid IN (SELECT childGuid FROM DescendantWalk)
                            CONNECT BY PRIOR h.o_parentguid = h.o_objguid AND h.o_hierarchytype = :inherhierarchytype
                        ),
                    SubsHierarchyClimb AS
                        (
                        SELECT h.o_parentguid par, h.o_objguid obj, LEVEL lev
                            FROM rev_curr_hierarchy h
                            START WITH h.o_hierarchytype = :subshierarchytype AND h.o_objguid IN (SELECT node FROM InherHierarchyWalk)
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
                    DistinctSubscriptions AS
                        (
                        select distinct s.o_subscrid id
                        from SubsHierarchyWalk hw 
                        join rev_subscriber s on hw.snode = s.o_rootobjguid
                        where s.o_isactive = N'Y'
                        )
                    SELECT rev_event_assgnmt_t (rev_object_id_seq.NEXTVAL, dq.o_distrrecid, ds.id, N'N', dq.o_revoper, dq.o_sourcerecord, dq.o_revseqno, dq.o_revtime)
                            BULK COLLECT INTO missed_events
                    FROM DistinctSubscriptions ds
                    CROSS JOIN rev_distr_queue dq
                    WHERE dq.o_entryid = :queueEntryId
                    AND NOT EXISTS (SELECT NULL FROM rev_event_assgnmt t WHERE t.o_distrrecid = dq.o_distrrecid AND t.o_sourcerecord = dq.o_sourcerecord and t.o_subscrid = ds.id);

                    :ret_cursor := rev_record_package.create_events_get_cursor(missed_events);
                END;");

                m_schemaWisdom.FixParameterBinding(cmd);

                var param = cmd.CreateParameter();
                param.ParameterName = ":queueEntryId";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) queueEntryId;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":parentGuid";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = objectGuid.ToByteArray();
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":ownHierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)(Int32)ownHierarchyType;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":subshierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)(Int32)subHierarchyType;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":inherhierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)(Int32)inheritanceHierarchyType;
                cmd.Parameters.Add(param);

                // Returns the newly created events for the descendants, mapped the same way as
                // rows read straight from the table.
                return SelectViaCursor(cmd);
                });
            }

        public void DeriveFromCurrentHierachy (IScopedConnection connection, ulong queueEntryId, Guid parentGuid, HierarchyType hierarchyType)
            {
            throw new NotSupportedException();
            }

        /// <summary>
        /// Fans the queue entry out to every active subscription reachable from parentGuid. It
        /// climbs first the inheritance hierarchy and then the subscription hierarchy. Each new row
        /// keeps the queue row's own distribution record and source record, and subscriptions that
        /// already have that triple are skipped.
        /// </summary>
        public void DeriveFromCurrentHierachy (IScopedConnection connection, ulong queueEntryId, Guid parentGuid, HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType)
            {
            ScopedCommand.Process (connection, cmd =>
                {
                // InherHierarchyWalk seeds with parentGuid itself from DUAL, so the start node is
                // searched even when it has no inheritance row. It then adds its inheritance
                // ancestors. The Fork join turns the climb into the start objects plus every
                // parent reached. DISTINCT keeps one row per subscription, so the MERGE sees each
                // triple once.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement (@"
                MERGE INTO rev_event_assgnmt target 
                USING (
                    WITH 
                    InherHierarchyWalk AS
                        (
                        SELECT CAST(:parentGuid AS RAW (16)) node FROM DUAL
                        UNION ALL
                        SELECT h.o_parentguid node
                            FROM rev_curr_hierarchy h
                            START WITH h.o_hierarchytype = :inherhierarchytype AND h.o_objguid = CAST(:parentGuid AS RAW (16))
                            CONNECT BY PRIOR h.o_parentguid = h.o_objguid AND h.o_hierarchytype = :inherhierarchytype
                        ),
                    SubsHierarchyClimb AS
                        (
                        SELECT h.o_parentguid par, h.o_objguid obj, LEVEL lev
                            FROM rev_curr_hierarchy h
                            START WITH h.o_hierarchytype = :subshierarchytype AND h.o_objguid IN (SELECT node FROM InherHierarchyWalk)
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
                    DistinctSubscriptions AS
                        (
                        SELECT DISTINCT s.o_subscrid id
                        FROM SubsHierarchyWalk hw 
                        JOIN rev_subscriber s ON hw.snode = s.o_rootobjguid
                        WHERE s.o_isactive = N'Y'
                        )
                    SELECT dq.o_distrrecid o_distrrecid, ds.id o_subscrid, N'N' o_ispublished, dq.o_revoper o_eventorigin, 
                            dq.o_sourcerecord o_sourcerecord, dq.o_revseqno o_sourcerevision, dq.o_revtime o_eventtimestamp
                    FROM DistinctSubscriptions ds
                    CROSS JOIN rev_distr_queue dq
                    WHERE dq.o_entryid = :queueEntryId
                    ) source
                    ON (target.o_distrrecid = source.o_distrrecid AND target.o_sourcerecord = source.o_sourcerecord AND target.o_subscrid = source.o_subscrid)
                    WHEN NOT MATCHED THEN 
                        INSERT ( o_eventid, o_distrrecid, o_subscrid, o_ispublished, o_eventorigin, o_sourcerecord, o_sourcerevision, o_eventtimestamp )
                        VALUES ( rev_object_id_seq.NEXTVAL, source.o_distrrecid, source.o_subscrid, source.o_ispublished, source.o_eventorigin, source.o_sourcerecord, source.o_sourcerevision, source.o_eventtimestamp)
                        ");

                // Binding happens after FixParameterBinding. :parentGuid and :inherhierarchytype
                // each appear twice in the SQL, but each is added once here.
                m_schemaWisdom.FixParameterBinding (cmd);

                var param = cmd.CreateParameter ();
                param.ParameterName = ":queueEntryId";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) queueEntryId;
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":parentGuid";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = parentGuid.ToByteArray ();
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":subshierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) (Int32) subHierarchyType;
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":inherhierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) (Int32) inheritanceHierarchyType;
                cmd.Parameters.Add (param);

                cmd.ExecuteNonQuery ();
                });
            }

        public void DeriveFromUnaffectedCurrentHierachy (IScopedConnection connection, ulong queueEntryId, Guid objectGuid, HierarchyType hierarchyType, Guid oldParentGuid, Guid newParentGuid)
            {
            throw new NotSupportedException();
            }

        /// <summary>
        /// Gives a source-record-0 event for the queue row's record to each active subscription
        /// that a move from oldParentGuid to newParentGuid leaves in place. Those are subscriptions
        /// reached from both the old and the new parent chain, plus any subscription on the
        /// object's own subscription chain. Existing triples are skipped.
        /// </summary>
        public void DeriveFromUnaffectedCurrentHierachy (IScopedConnection connection, ulong queueEntryId, Guid objectGuid,
            HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType, Guid oldParentGuid, Guid newParentGuid)
            {
            ScopedCommand.Process (connection, cmd =>
                {
                // Each climb is tagged. Old-parent rows get bal -1, new-parent rows bal +1, and
                // rows from the object's own chain get bal 0 with own 1. A subscription passes
                // when MAX(bal)+MIN(bal) is 0 or MAX(own) is 1. Example: S1 above both parents has
                // -1 and +1, so the sum is 0 and it passes. S2 only above the old parent gives -2
                // and fails. S3 reached only through new gives 2 and fails. S4 on the object's own
                // chain passes through own.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement (@"
                    MERGE INTO rev_event_assgnmt target 
                    USING (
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
                        SubsHierarchyClimbOwn AS
                            (
                            SELECT h.o_parentguid par, h.o_objguid obj, LEVEL lev
                                FROM rev_curr_hierarchy h
                                START WITH h.o_hierarchytype = :subshierarchytype AND h.o_objguid = cast(:objectguid as RAW(16))
                                CONNECT BY PRIOR h.o_parentguid = h.o_objguid AND h.o_hierarchytype = :subshierarchytype
                            ),
                        SubsHierarchyClimb AS
                            (
                            SELECT cl.par, cl.obj, cl.lev, -1 bal, 0 own FROM SubsHierarchyClimbOld cl
                            UNION ALL
                            SELECT cl.par, cl.obj, cl.lev, 1 bal, 0 own FROM SubsHierarchyClimbNew cl
                            UNION ALL
                            SELECT cl.par, cl.obj, cl.lev, 0 bal, 1 own FROM SubsHierarchyClimbOwn cl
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
                                cl.bal bal, cl.own own
                                FROM SubsHierarchyClimb cl
                                LEFT OUTER JOIN Fork f ON f.lev=cl.lev
                            ),
                        AllSubscriptions AS
                            (
                            SELECT s.o_subscrid id, hw.bal hmode, hw.own own
                            FROM SubsHierarchyWalk hw 
                            JOIN rev_subscriber s ON hw.snode = s.o_rootobjguid
                            WHERE s.o_isactive = N'Y'
                            ),
                        UnaffectedSubscriptions AS
                            (
                            SELECT s.id FROM AllSubscriptions s
                            GROUP BY s.id
                            HAVING MAX(s.hmode) + MIN(s.hmode) = 0 or MAX(s.own) = 1
                            )
                        SELECT dq.o_distrrecid o_distrrecid, ds.id o_subscrid, N'N' o_ispublished, dq.o_revoper o_eventorigin, 
                                0 o_sourcerecord, dq.o_revseqno o_sourcerevision, dq.o_revtime o_eventtimestamp
                        FROM UnaffectedSubscriptions ds
                        CROSS JOIN rev_distr_queue dq
                        WHERE dq.o_entryid = :queueEntryId
                        ) source
                    ON (target.o_distrrecid = source.o_distrrecid AND target.o_sourcerecord = source.o_sourcerecord AND target.o_subscrid = source.o_subscrid)
                    WHEN NOT MATCHED THEN 
                        INSERT ( o_eventid, o_distrrecid, o_subscrid, o_ispublished, o_eventorigin, o_sourcerecord, o_sourcerevision, o_eventtimestamp )
                        VALUES ( rev_object_id_seq.NEXTVAL, source.o_distrrecid, source.o_subscrid, source.o_ispublished, source.o_eventorigin, source.o_sourcerecord, source.o_sourcerevision, source.o_eventtimestamp)
                        ");

                m_schemaWisdom.FixParameterBinding (cmd);

                var param = cmd.CreateParameter ();
                param.ParameterName = ":queueEntryId";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) queueEntryId;
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":objectguid";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = objectGuid.ToByteArray ();
                // The object guid seeds only the own-chain climb, SubsHierarchyClimbOwn. The
                // inheritance walks start from the old and new parent guids.
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":subshierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) (Int32) subHierarchyType;
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":inherhierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) (Int32) inheritanceHierarchyType;
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":newparentguid";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = newParentGuid.ToByteArray ();
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":oldparentguid";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = oldParentGuid.ToByteArray ();
                cmd.Parameters.Add (param);

                cmd.ExecuteNonQuery ();
                });
            }

        /// <summary>
        /// Variant for a link change: there is no own chain, and a third climb starts at
        /// linkParentGuid with weight +1 when gotLinked is true and -1 otherwise. A subscription
        /// passes only when its weights include both signs, so MAX+MIN is 0. Matching rows get
        /// source record 0 and existing triples are skipped.
        /// </summary>
        public void DeriveFromUnaffectedCurrentHierachy (IScopedConnection connection, ulong queueEntryId, HierarchyType subHierarchyType,
            bool gotLinked, Guid linkParentGuid, HierarchyType inheritanceHierarchyType, Guid oldParentGuid, Guid newParentGuid)
            {
            ScopedCommand.Process (connection, cmd =>
                {
                // Example with gotLinked true: a subscription reached through old (-1) and link
                // (+1) sums to 0 and gets the event. One reached through new (+1) and link (+1)
                // sums to 2 and does not. One reached through old and new passes whatever the link
                // weight is. With gotLinked false, the new-plus-link case sums to 0 and passes
                // instead.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement (@"
                MERGE INTO rev_event_assgnmt target 
                USING (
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
                    UnaffectedSubscriptions AS
                        (
                        SELECT s.id FROM AllSubscriptions s
                        GROUP BY s.id
                        HAVING MAX(s.hmode) + MIN(s.hmode) = 0
                        )
                    SELECT dq.o_distrrecid o_distrrecid, ds.id o_subscrid, N'N' o_ispublished, dq.o_revoper o_eventorigin, 
                           0 o_sourcerecord, dq.o_revseqno o_sourcerevision, dq.o_revtime o_eventtimestamp
                    FROM UnaffectedSubscriptions ds
                    CROSS JOIN rev_distr_queue dq
                    WHERE dq.o_entryid = :queueEntryId
                        ) source
                    ON (target.o_distrrecid = source.o_distrrecid and target.o_sourcerecord = source.o_sourcerecord and target.o_subscrid = source.o_subscrid)
                    WHEN NOT MATCHED THEN 
                        INSERT ( o_eventid, o_distrrecid, o_subscrid, o_ispublished, o_eventorigin, o_sourcerecord, o_sourcerevision, o_eventtimestamp )
                        VALUES ( rev_object_id_seq.NEXTVAL, source.o_distrrecid, source.o_subscrid, source.o_ispublished, source.o_eventorigin, source.o_sourcerecord, source.o_sourcerevision, source.o_eventtimestamp)
                        ");

                m_schemaWisdom.FixParameterBinding (cmd);

                var param = cmd.CreateParameter ();
                param.ParameterName = ":queueEntryId";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) queueEntryId;
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":subshierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) (Int32) subHierarchyType;
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":inherhierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) (Int32) inheritanceHierarchyType;
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":newparentguid";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = newParentGuid.ToByteArray ();
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":oldparentguid";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = oldParentGuid.ToByteArray ();
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":linkparentguid";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = linkParentGuid.ToByteArray ();
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":lnkmode";
                param.DbType = DbType.Int32;
                param.Direction = ParameterDirection.Input;
                // +1 or -1 is the only weight this parameter carries. The SQL casts it to
                // number(20,0) so that all three UNION ALL branches yield the same bal type.
                param.Value = gotLinked ? 1 : -1;
                cmd.Parameters.Add (param);

                cmd.ExecuteNonQuery ();
                });
            }

        /// <summary>
        /// Gives a source-record-0 event for the queue row's record to each active subscription on
        /// the subscription chains that start at objectGuid's inheritance parents. Subscriptions
        /// that already hold that triple are skipped.
        /// </summary>
        public void DeriveFromUnaffectedCurrentHierachyWhenLnkChanges (IScopedConnection connection, ulong queueEntryId, Guid objectGuid,
            HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType)
            {
            ScopedCommand.Process (connection, cmd =>
                {
                // InherHierarchyWalkOwn selects only o_parentguid values, so objectGuid itself is
                // not a start node, unlike the other walks, which seed their start guid from DUAL.
                // An object with no inheritance parent therefore reaches no subscription and
                // inserts nothing.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement (@"
                MERGE INTO rev_event_assgnmt target 
                USING (
                    WITH 
                    InherHierarchyWalkOwn AS
                        (
                        SELECT h.o_parentguid node
                            FROM rev_curr_hierarchy h
                            START WITH h.o_hierarchytype = :inherhierarchytype AND h.o_objguid = cast(:objectguid as RAW(16))
                            CONNECT BY PRIOR h.o_parentguid = h.o_objguid AND h.o_hierarchytype = :inherhierarchytype
                        ),
                    SubsHierarchyClimbOwn AS
                        (
                        SELECT h.o_parentguid par, h.o_objguid obj, LEVEL lev
                            FROM rev_curr_hierarchy h
                            START WITH h.o_hierarchytype = :subshierarchytype AND h.o_objguid IN (SELECT node FROM InherHierarchyWalkOwn)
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
                            FROM SubsHierarchyClimbOwn cl
                            LEFT OUTER JOIN Fork f ON f.lev=cl.lev
                        ),
                    UnaffectedSubscriptions AS
                        (
                        SELECT DISTINCT s.o_subscrid id
                        FROM SubsHierarchyWalk hw 
                        JOIN rev_subscriber s ON hw.snode = s.o_rootobjguid
                        WHERE s.o_isactive = N'Y'
                        )
                    SELECT dq.o_distrrecid o_distrrecid, ds.id o_subscrid, N'N' o_ispublished, dq.o_revoper o_eventorigin, 
                           0 o_sourcerecord, dq.o_revseqno o_sourcerevision, dq.o_revtime o_eventtimestamp
                    FROM UnaffectedSubscriptions ds
                    CROSS JOIN rev_distr_queue dq
                    WHERE dq.o_entryid = :queueEntryId
                        ) source
                    ON (target.o_distrrecid = source.o_distrrecid and target.o_sourcerecord = source.o_sourcerecord and target.o_subscrid = source.o_subscrid)
                    WHEN NOT MATCHED THEN 
                        INSERT ( o_eventid, o_distrrecid, o_subscrid, o_ispublished, o_eventorigin, o_sourcerecord, o_sourcerevision, o_eventtimestamp )
                        VALUES ( rev_object_id_seq.NEXTVAL, source.o_distrrecid, source.o_subscrid, source.o_ispublished, source.o_eventorigin, source.o_sourcerecord, source.o_sourcerevision, source.o_eventtimestamp)
                        ");

                m_schemaWisdom.FixParameterBinding (cmd);

                var param = cmd.CreateParameter ();
                param.ParameterName = ":queueEntryId";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) queueEntryId;
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":objectguid";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = objectGuid.ToByteArray ();
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":subshierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) (Int32) subHierarchyType;
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":inherhierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) (Int32) inheritanceHierarchyType;
                cmd.Parameters.Add (param);

                cmd.ExecuteNonQuery ();
                });
            }

        /// <summary>
        /// Marks one event as published. It returns true only when this call changed a row from a
        /// value other than 'Y'. An unknown id, or a row that was already published, returns false.
        /// </summary>
        public bool SetPublished (IScopedConnection connection, ulong eventId)
            {
            return ScopedCommand.Process (connection, cmd =>
                {
                // RETURNING 'Y' INTO :wasDone writes 'Y' only when the UPDATE touched a row.
                // Otherwise the output stays empty, which is how the method tells "changed now"
                // from "nothing to change".
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement (@"
                    UPDATE rev_event_assgnmt 
                    SET o_ispublished = 'Y'
                    WHERE o_eventid = :entryid AND o_ispublished <> N'Y'
                    RETURNING 'Y' INTO :wasDone");

                var param = cmd.CreateParameter ();
                param.ParameterName = ":entryid";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) eventId;
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":wasDone";
                param.DbType = DbType.String;
                // Size must be set for a string output parameter so the provider reserves room.
                // Two characters is enough for the single 'Y'.
                param.Size = 2;
                param.Direction = ParameterDirection.Output;
                cmd.Parameters.Add (param);

                cmd.ExecuteNonQuery ();

                // param.Value as String turns DBNull into null, and string.Equals on null gives
                // false, so a missed update reads as false instead of throwing.
                var wasDone = string.Equals (param.Value as String, "Y", StringComparison.InvariantCultureIgnoreCase);


                return wasDone;
                });
            }

        /// <summary>
        /// Returns at most maxRecords unpublished events for one subscription, taking those with
        /// the lowest source revision first and breaking ties by event id. It suits batch-by-batch
        /// publishing together with SetPublished.
        /// </summary>
        public List<EventAssignmentDaoEntry> SelectUnpublishedAssignments (IScopedConnection connection, ulong subscriptionId, uint maxRecords)
            {
            return ScopedCommand.Process (connection, cmd =>
                {
                // maxRecords is a uint, so formatting it into the text can only produce digits.
                // ROW_NUMBER counts over all of the subscription's unpublished rows, and r_nr <=
                // maxRecords cuts the list. A value of 0 returns an empty list.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement (String.Format (@"
                    SELECT o_eventid, o_distrrecid, o_subscrid, o_ispublished, o_eventorigin,
                           o_sourcerecord, o_sourcerevision, o_eventtimestamp
                    FROM (SELECT r.*, ROW_NUMBER() OVER (ORDER BY o_sourcerevision ASC, o_eventid ASC) r_nr 
                            FROM rev_event_assgnmt r
                            WHERE o_ispublished = 'N' AND o_subscrid = :subscrId
                        ) a
                    where r_nr <= {0}", maxRecords));

                var param = cmd.CreateParameter ();
                param.ParameterName = ":subscrId";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) subscriptionId;
                cmd.Parameters.Add (param);

                return Select (cmd);
                });
            }

        public List<EventAssignmentDaoEntry> IntroduceReferencedObjectToDonorSubscriptions (IScopedConnection connection, ulong queueEntryId, HierarchyType hierarchyType,
            Guid donorObjGuid, HierarchyType acceptorHierarchy, Guid acceptorObjGuid)
            {
            throw new NotSupportedException();
            }

        /// <summary>
        /// For each active subscription reached from the donor object, through the inheritance
        /// hierarchy and then the subscription hierarchy, it creates an event on every distribution
        /// record of the acceptor object in acceptorHierarchy. Subscription-acceptor pairs that
        /// already have a source-record-0 row are left out. The created rows are returned as
        /// entries.
        /// </summary>
        public List<EventAssignmentDaoEntry> IntroduceReferencedObjectToDonorSubscriptions (IScopedConnection connection, ulong queueEntryId,
            HierarchyType subHierarchyType, HierarchyType inheritanceHierarchyType, Guid donorObjGuid, HierarchyType acceptorHierarchy, Guid acceptorObjGuid)
            {
            return ScopedCommand.Process (connection, cmd =>
                {
                // The result is the cross product of DistinctSubscriptions, Acceptor and the
                // single queue row. Example: 2 subscriptions and 1 acceptor record give 2 events
                // unless one already exists. The revision and timestamp come from the queue row,
                // while the origin comes from :revoper and the source record is fixed at 0.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement (@"
                    DECLARE
                        missed_events rev_event_assgnmt_tt;
                    BEGIN
                    WITH 
                    InherHierarchyWalk AS
                        (
                        SELECT CAST(:donorguid AS RAW(16)) node FROM DUAL
                        UNION ALL
                        SELECT h.o_parentguid
                            FROM rev_curr_hierarchy h 
                            START WITH h.o_objguid = CAST(:donorguid AS RAW(16)) AND  h.o_hierarchytype = :inherhierarchytype
                            CONNECT BY PRIOR h.o_parentguid = h.o_objguid AND h.o_hierarchytype = :inherhierarchytype
                        ),
                    SubsHierarchyClimb AS
                        (
                        SELECT h.o_parentguid par, h.o_objguid obj, LEVEL lev
                            FROM rev_curr_hierarchy h
                            START WITH h.o_hierarchytype = :subshierarchytype AND h.o_objguid IN (SELECT node FROM InherHierarchyWalk)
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
                    DistinctSubscriptions AS
                        (
                        SELECT DISTINCT s.o_subscrid id
                        FROM SubsHierarchyWalk hw 
                        JOIN rev_subscriber s ON hw.snode = s.o_rootobjguid
                        where s.o_isactive = N'Y'
                        ),
                    Acceptor AS
                        (
                        SELECT ah.o_distrrecid o_distrrecid
                        FROM rev_curr_hierarchy ah
                        WHERE ah.o_objguid= CAST(:acceptorguid AS RAW(16))
                            AND ah.o_hierarchytype = :acceptorhierarchy
                        )
                    SELECT rev_event_assgnmt_t (rev_object_id_seq.NEXTVAL, ac.o_distrrecid, ds.id, N'N', :revoper, 0, dq.o_revseqno, dq.o_revtime)
                            BULK COLLECT INTO missed_events
                        FROM DistinctSubscriptions ds
                        CROSS JOIN Acceptor ac
                        CROSS JOIN rev_distr_queue dq
                        WHERE dq.o_entryid = :queueEntryId
                        AND NOT EXISTS (SELECT NULL FROM rev_event_assgnmt t WHERE t.o_distrrecid = ac.o_distrrecid AND t.o_sourcerecord = 0 and t.o_subscrid = ds.id);

                    :ret_cursor := rev_record_package.create_events_get_cursor(missed_events);
                    END;");

                m_schemaWisdom.FixParameterBinding(cmd);

                var param = cmd.CreateParameter();
                param.ParameterName = ":queueEntryId";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) queueEntryId;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":revoper";
                param.DbType = DbType.String;
                param.Direction = ParameterDirection.Input;
                // The origin is the Orphaning value for every created row, whatever o_revoper the
                // queue row holds.
                param.Value = RevisionRecordOrigin.Orphaning.ToDbString();
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":acceptorhierarchy";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)(Int32)acceptorHierarchy;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":subshierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)(Int32)subHierarchyType;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":inherhierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)(Int32)inheritanceHierarchyType;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":donorguid";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = donorObjGuid.ToByteArray();
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":acceptorguid";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = acceptorObjGuid.ToByteArray();
                cmd.Parameters.Add(param);

                // Returns only the events created by this call, read from the ref cursor through
                // the same factory as ordinary queries.
                return SelectViaCursor(cmd);
                });
            }

        /// <summary>
        /// Moves every event of one subscription to another. Rows that the target already has for
        /// the same distribution record and source record are deleted from the source subscription
        /// instead of being moved.
        /// </summary>
        public void MoveEventsToAnotherSubscription (IScopedConnection connection, ulong fromSubscription, ulong toSubscription)
            {
            ScopedCommand.Process (connection, cmd =>
                {
                // The DELETE must run before the UPDATE. Otherwise the UPDATE would leave two rows
                // with the same record, source record and subscription triple, which the MERGE
                // derivations treat as a single key. Example: if both subscriptions have (record
                // 7, source 0), the "from" row is deleted and the others are re-pointed.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement (@"
                    BEGIN
                    DELETE FROM rev_event_assgnmt
                    WHERE o_subscrid = :fromsubscrid
                    AND EXISTS 
                        (
                        SELECT NULL 
                        FROM rev_event_assgnmt a2 
                        WHERE rev_event_assgnmt.o_distrrecid = a2.o_distrrecid
                        AND rev_event_assgnmt.o_sourcerecord = a2.o_sourcerecord 
                        AND a2.o_subscrid = :tosubscrid
                        );
                    UPDATE rev_event_assgnmt
                    SET o_subscrid = :tosubscrid
                    WHERE o_subscrid = :fromsubscrid;
                    END;");

                var param = cmd.CreateParameter ();
                param.ParameterName = ":fromsubscrid";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) fromSubscription;
                cmd.Parameters.Add (param);

                param = cmd.CreateParameter ();
                param.ParameterName = ":tosubscrid";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) toSubscription;
                cmd.Parameters.Add (param);

                cmd.ExecuteNonQuery ();
                });
            }

        /// <summary>
        /// Adds the ref-cursor output parameter through m_schemaWisdom and then reads it like a
        /// query. The PL/SQL text must assign :ret_cursor for this to return rows.
        /// </summary>
        private List<EventAssignmentDaoEntry> SelectViaCursor (DbCommand cmd)
            {
            // The cursor parameter is added after all the inputs, so it becomes the last parameter
            // of the command.
            m_schemaWisdom.AddCursorParam(cmd);
            return Select(cmd);
            }

        /// <summary>
        /// Executes the command as a reader and turns each row into an EventAssignmentDaoEntry. A
        /// result with no rows gives an empty list, not null. The reader is disposed by the using
        /// block even when mapping throws.
        /// </summary>
        private List<EventAssignmentDaoEntry> Select (DbCommand cmd)
            {
            var result = new List<EventAssignmentDaoEntry>();
            using (var reader = cmd.ExecuteReader())
                {
                // One factory is built per result set, so column ordinals are resolved once rather
                // than on every row.
                var factory = new EventAssignmentDaoEntryFactory (reader);

                while (reader.Read())
                    {
                    result.Add(factory.ConstructFromCurrentRow(reader));
                    }
                }
            return result;
            }

        /// <summary>
        /// Deletes the published events of one distribution record that no rev_push_queue row
        /// references by event id. It then reports through noEventsLeft whether the record has no
        /// event rows at all, including unpublished or still-queued ones.
        /// </summary>
        public void PurgePublishedEventsNotInQueue (IScopedConnection connection, UInt64 distRecordId, out bool noEventsLeft)
            {
            // An out parameter cannot be used inside a lambda, so the result goes into this
            // captured local and is copied out after Process returns. It starts at true.
            bool noEventsLeft1 = true;
            ScopedCommand.Process (connection, cmd =>
                {
                // The DELETE and the existence test run in one PL/SQL block, so the test sees the
                // table as the DELETE left it. :remains gets 'Y' when any row for the record is
                // left.
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement (@"
                    BEGIN
                        DELETE FROM rev_event_assgnmt
                            WHERE o_distrrecid = :distrrecid
                            AND o_ispublished = 'Y' AND NOT EXISTS (SELECT NULL FROM rev_push_queue q WHERE q.o_eventid = rev_event_assgnmt.o_eventid);
                    SELECT (CASE WHEN EXISTS (SELECT NULL FROM rev_event_assgnmt where o_distrrecid = :distrrecid)
                            THEN 'Y' ELSE 'N' END) INTO :remains FROM DUAL;
                    END;");

                m_schemaWisdom.FixParameterBinding (cmd);

                var param = cmd.CreateParameter();
                param.ParameterName = ":distrrecid";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) distRecordId;
                cmd.Parameters.Add(param);
                
                param = cmd.CreateParameter();
                param.ParameterName = ":remains";
                param.DbType = DbType.String;
                param.Direction = ParameterDirection.InputOutput;
                // The parameter is InputOutput with a starting value of 'N', so it carries a
                // defined value into the block even before the SELECT INTO assigns it.
                param.Value = "N";
                cmd.Parameters.Add(param);

                cmd.ExecuteNonQuery();

                // Any value other than exactly "Y", including null, counts as nothing left. Note
                // that this check is case-sensitive, unlike the published-flag checks.
                noEventsLeft1 = ! "Y".Equals(param.Value as String);
                });
            // When Process throws, this line is not reached and the exception leaves the method.
            noEventsLeft = noEventsLeft1;
            }

        /// <summary>
        /// Maps the current row of a reader over the eight assignment columns into an
        /// EventAssignmentDaoEntry. Columns are looked up by name once, so the row source can put
        /// them in any order as long as the names match.
        /// </summary>
        public class EventAssignmentDaoEntryFactory
            {
            /// <summary>
            /// Each of these holds the column ordinal of one assignment field. They are set in the
            /// constructor and used for every row.
            /// </summary>
            protected Int32 EventIdOrd { get; private set; }
            protected Int32 DistRecordIdOrd { get; private set; }
            protected Int32 SubscIdOrd { get; private set; }
            protected Int32 IsPublishedOrd { get; private set; }
            protected Int32 OriginOrd { get; private set; }
            protected Int32 SrcRecOrd { get; private set; }
            protected Int32 RevOrd { get; private set; }
            protected Int32 TstOrd { get; private set; }

            /// <summary>
            /// GetOrdinal is called only when the reader has rows. With no rows every ordinal stays
            /// 0, but Select never reads a row in that case, so those zeros are never used.
            /// </summary>
            public EventAssignmentDaoEntryFactory (DbDataReader reader)
                {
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
            /// Reads one row using the ordinals cached in the constructor. The reader must already
            /// be positioned on a row by Read.
            /// </summary>
            public EventAssignmentDaoEntry ConstructFromCurrentRow (DbDataReader reader)
                {
                // Oracle numbers arrive as decimal. The explicit conversion to UInt64 drops any
                // fraction and throws OverflowException for negative or too-large values.
                var eventId = (UInt64) reader.GetDecimal (EventIdOrd);
                var distRecordId = (UInt64) reader.GetDecimal (DistRecordIdOrd);
                var subscrId = (UInt64) reader.GetDecimal (SubscIdOrd);
                // A 'Y' in either case means published, and any other text reads as false.
                // GetString requires a non-null value, so a NULL flag would throw here.
                var isPublished = reader.GetString (IsPublishedOrd).Equals ("Y", StringComparison.InvariantCultureIgnoreCase);
                var eventOrigin = reader.GetEventOrigin (OriginOrd);
                var sourceRecord = (UInt64) reader.GetDecimal (SrcRecOrd);
                var sourceRevision = (UInt64) reader.GetDecimal (RevOrd);
                var eventTimestamp = reader.GetUtcTime (TstOrd);

                // The constructor receives the fields in table column order, from event id through
                // timestamp.
                return new EventAssignmentDaoEntry (eventId, distRecordId, subscrId, isPublished, eventOrigin, sourceRecord, sourceRevision, eventTimestamp);
                }
            }
        }
    }
