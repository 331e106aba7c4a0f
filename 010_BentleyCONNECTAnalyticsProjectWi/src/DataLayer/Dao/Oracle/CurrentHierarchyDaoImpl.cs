/*
 * Reads and writes rows of the rev_curr_hierarchy table on Oracle, where each row links an object
 * guid to a parent guid and a distribution record id within one hierarchy type. Each method runs
 * one statement through ScopedCommand.Process on the caller's connection. Guids are bound as
 * 16-byte binary values, and hierarchy types and record ids as decimals; result rows are mapped
 * back to CurrentHierarchyEntry. RecordInCurrentHierarchy inserts or re-parents entries and the
 * two remove methods delete them. The select methods return children, a single entry, or the roots
 * reached through a second hierarchy.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.Oracle {
    using DataLayer.Connection;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.IO;
    using Tables.SchemaUtils;

    internal class CurrentHierarchyDaoImpl : ICurrentHierarchyDao {
        /// <summary>
        /// Built once per instance for the Oracle database type. It rewrites statement text through
        /// FinalProcessStatement, and two methods also use it to adjust parameter binding and to
        /// add the output cursor parameter.
        /// </summary>
        private readonly ISchemaWisdom m_schemaWisdom = SchemaWisdomFactory.GetWisdom (ProjectWiseUploadPlugin.DataLayer.Dto.DatabaseType.Oracle);

        /// <summary>
        /// Returns every entry whose parent is parentGuid in the given hierarchy type, or an empty
        /// list when none match. There is no ORDER BY, so rows come back in whatever order the
        /// database yields.
        /// </summary>
        public List<CurrentHierarchyEntry> SelectChildren (IScopedConnection connection, Guid parentGuid, HierarchyType hierarchyType) {
            return ScopedCommand.Process (connection, cmd => {
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement (@"
                    select h.o_parentguid, h.o_objguid, h.o_distrrecid, h.o_hierarchytype
                        from rev_curr_hierarchy h 
                        where h.o_parentguid = :parentGuid and h.o_hierarchytype = :hierarchytype
                        ");
                var param = cmd.CreateParameter ();
                param.ParameterName = ":parentGuid";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                // Guid.ToByteArray writes the 16 bytes in .NET's mixed-endian layout, and rows are
                // read back with new Guid(byte[]) in the same layout, so a guid round-trips to the
                // value that was stored.
                param.Value = parentGuid.ToByteArray ();
                cmd.Parameters.Add (param);
                param = cmd.CreateParameter ();
                param.ParameterName = ":hierarchytype";
                param.Direction = ParameterDirection.Input;
                // The enum is sent as a decimal to match a NUMBER column; no DbType is set, so the
                // provider infers it from the value.
                param.Value = (decimal) hierarchyType;
                cmd.Parameters.Add (param);

                using (var reader = cmd.ExecuteReader ()) {
                    var ret = new List<CurrentHierarchyEntry> ();
                    while (reader.Read ()) {
                        var parentGuidRead = new Guid ((byte[]) reader.GetValue (0));
                        var objectGuidRead = new Guid ((byte[]) reader.GetValue (1));
                        // NUMBER columns are read as decimal. Converting a value outside ulong's
                        // range, such as a negative id, throws OverflowException.
                        var distrRecordId = (ulong) reader.GetDecimal (2);
                        var hierarchyTypeRead = (ulong) reader.GetDecimal (3);
                        // The type column goes through ulong and int before the enum cast, so a
                        // stored 2 becomes (HierarchyType)2 even if no enum member has that value.
                        var read = new CurrentHierarchyEntry ((HierarchyType) (int) hierarchyTypeRead, parentGuidRead, objectGuidRead, distrRecordId);
                        ret.Add (read);
                    }
                    return ret;
                }
            });
        }

        /// <summary>
        /// Looks up the one entry for objectGuid in the given hierarchy type and returns null when
        /// no row matches. If several rows matched, only the first one read would be returned.
        /// </summary>
        public CurrentHierarchyEntry SelectEntry (IScopedConnection connection, Guid objectGuid, HierarchyType hierarchyType) {
            return ScopedCommand.Process (connection, cmd => {
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement (@"
                    select h.o_parentguid, h.o_objguid, h.o_distrrecid, h.o_hierarchytype
                        from rev_curr_hierarchy h 
                        where h.o_objguid = :objGuid and h.o_hierarchytype = :hierarchytype
                        ");
                var param = cmd.CreateParameter ();
                param.ParameterName = ":objGuid";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = objectGuid.ToByteArray ();
                cmd.Parameters.Add (param);
                param = cmd.CreateParameter ();
                param.ParameterName = ":hierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) hierarchyType;
                cmd.Parameters.Add (param);

                using (var reader = cmd.ExecuteReader ()) {
                    // Only the first row is consumed; any further rows are discarded when the
                    // reader is disposed.
                    if (reader.Read ()) {
                        var parentGuidRead = new Guid ((byte[]) reader.GetValue (0));
                        var objectGuidRead = new Guid ((byte[]) reader.GetValue (1));
                        var distrRecordId = (ulong) reader.GetDecimal (2);
                        var hierarchyTypeRead = (ulong) reader.GetDecimal (3);
                        return new CurrentHierarchyEntry ((HierarchyType) (int) hierarchyTypeRead, parentGuidRead, objectGuidRead, distrRecordId);
                    } else {
                        return null;
                    }
                }
            });
        }

        /// <summary>
        /// Rows are tagged with joinedHierarchyType instead of reading a type column, because the
        /// walk only follows rows of that type.
        /// </summary>
        public List<CurrentHierarchyEntry> SelectRootsInOtherHierarchyJoinedByChildren (IScopedConnection connection, Guid parentGuid, HierarchyType ownHierarchyType, HierarchyType joinedHierarchyType) {
            // The innermost query starts from each child that also has a row in the joined
            // hierarchy and uses CONNECT BY PRIOR parent = object to climb toward ancestors.
            // CONNECT_BY_ROOT tags each row with its starting child and LEVEL counts the steps
            // taken. ROW_NUMBER, ordered by level descending per starting child, gives depth 1 to
            // the highest row reached, and DISTINCT merges children that share a top. Example:
            // children A and B both climb to X, whose parent R has no joined row; the result is
            // one row (R, X, X's record id).
            return ScopedCommand.Process (connection, cmd => {
                /*
                 * Takes the children of parentGuid in the own hierarchy, walks each of them upwards in the joined
                 * hierarchy and returns the topmost entry reached from each child (distinct).
                 */
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement (@"
                    SELECT parentGuid, childGuid, recId
                    FROM --RootEntries (parentGuid, childGuid, recId)
                        (
                        SELECT DISTINCT h.parentGuid, h.childGuid, h.recId
                            FROM --NumberedDepth (parentGuid, childGuid, recId, depth) as
                                (
                                SELECT h.parentGuid, h.childGuid, h.recId,
                                       ROW_NUMBER() OVER (PARTITION BY h.sourceGuid ORDER BY h.hlevel DESC) depth
                                    FROM --HierarchyWalk (sourceGuid, parentGuid, childGuid, recId, hlevel) as
                                        (
                                        SELECT CONNECT_BY_ROOT h.o_objguid sourceGuid, 
                                                h.o_parentguid parentGuid, h.o_objguid childGuid, h.o_distrrecid recId, LEVEL hlevel
                                        FROM rev_curr_hierarchy h
                                        START WITH h.o_hierarchytype = :joinedHierarchyType
                                              AND h.o_objguid IN --Children (childGuid) as
                                                        (
                                                        SELECT h.o_objguid
                                                            FROM rev_curr_hierarchy h 
                                                            WHERE h.o_parentguid = :parentGuid AND h.o_hierarchytype = :ownHierarchytype
                                                        )
                                        CONNECT BY PRIOR h.o_parentguid = h.o_objguid AND h.o_hierarchytype = :joinedHierarchyType
                                        ) h
                                ) h
                            WHERE h.depth = 1
                        ) re");
                // Applied after the text is set and before any parameter is added. This statement
                // is the only one here that refers to a placeholder, :joinedHierarchyType, in two
                // places.
                m_schemaWisdom.FixParameterBinding (cmd);

                var param = cmd.CreateParameter ();
                param.ParameterName = ":parentGuid";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = parentGuid.ToByteArray ();
                cmd.Parameters.Add (param);
                param = cmd.CreateParameter ();
                param.ParameterName = ":ownHierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) ownHierarchyType;
                cmd.Parameters.Add (param);
                param = cmd.CreateParameter ();
                param.ParameterName = ":joinedHierarchyType";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) joinedHierarchyType;
                cmd.Parameters.Add (param);
                using (var reader = cmd.ExecuteReader ()) {
                    var ret = new List<CurrentHierarchyEntry> ();
                    while (reader.Read ()) {
                        var parentGuidRead = new Guid ((byte[]) reader.GetValue (0));
                        var objectGuidRead = new Guid ((byte[]) reader.GetValue (1));
                        var distrRecordId = (ulong) reader.GetDecimal (2);
                        // A child with no row in the joined hierarchy is dropped by START WITH, so
                        // the list can be shorter than the child count, or empty.
                        var read = new CurrentHierarchyEntry (joinedHierarchyType, parentGuidRead, objectGuidRead, distrRecordId);
                        ret.Add (read);
                    }

                    return ret;
                }
            });
        }

        /// <summary>
        /// Inserts or re-parents objectGuid in one hierarchy type and reports whether the row was
        /// inserted, moved from a different parent, or left under the same parent.
        /// </summary>
        public HierarchyUpdateResult RecordInCurrentHierarchy (IScopedConnection connection, Guid objectGuid, HierarchyType hierarchyType, Guid parentGuid, ulong distRecordId)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                /*
                 * Conceptually this process is:
                 * - If there is already an entry for the combination objguid-hierarchytype, use the clause `FOR UPDATE OF o_parentguid, o_distrrecid`
                 *   to obtain an exclusive lock on both columns so that we can safely change them, else (NO_DATA_FOUND)
                 * - Insert the key; if another connection inserted it at the same time (unique constraint violation), start again (up to 5 times)
                 * Returns:
                 * - NULL if the entry was inserted
                 * - else the previous parent guid
                 */
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement(@"
                        DECLARE
                            existing_row_id ROWID;
                            old_parent RAW(16);
                            results rev_guid_tt;
                        BEGIN
                            FOR i IN 1 .. 5 LOOP
                                BEGIN 
                                    SELECT ROWID, o_parentguid INTO existing_row_id, old_parent FROM rev_curr_hierarchy h
                                        WHERE h.o_objguid = :objguid1 AND h.o_hierarchytype = :hierarchytype1
                                        FOR UPDATE OF o_parentguid, o_distrrecid;
                                    EXIT;
                                EXCEPTION WHEN NO_DATA_FOUND THEN
                                    BEGIN
                                        INSERT INTO rev_curr_hierarchy (o_objguid, o_parentguid, o_distrrecid, o_hierarchytype) 
                                        VALUES (:objguid2, :parentGuid2, :distRecordId2, :hierarchytype2);
                                        SELECT NULL BULK COLLECT INTO results FROM DUAL;
                                        EXIT;
                                    EXCEPTION WHEN OTHERS THEN
                                        IF SQLCODE != -1 THEN
                                            RAISE;
                                        END IF;
                                    END;
                                END;
                            END LOOP;

                            IF existing_row_id IS NOT NULL THEN
                                UPDATE rev_curr_hierarchy SET o_parentguid = :parentGuid3, o_distrrecid = :distRecordId3
                                WHERE ROWID = existing_row_id;
                                SELECT old_parent BULK COLLECT INTO results FROM DUAL;
                            END IF;

                            IF results IS NULL THEN
                                RAISE_APPLICATION_ERROR (-20002, 'failed to register object to object hierarchy!');
                            END IF;

                            OPEN :ret_cursor FOR SELECT * FROM TABLE(CAST (results AS rev_guid_tt));
                        END;");
                // Each placeholder appears once in the PL/SQL block, so each value is bound once
                // per use. Suffix 1 belongs to the locking select, 2 to the insert and 3 to the
                // update.
                var param = cmd.CreateParameter();
                param.ParameterName = ":objguid1";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = objectGuid.ToByteArray();
                cmd.Parameters.Add(param);
                param = cmd.CreateParameter();
                param.ParameterName = ":hierarchytype1";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)hierarchyType;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":objguid2";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = objectGuid.ToByteArray();
                cmd.Parameters.Add(param);
                param = cmd.CreateParameter();
                param.ParameterName = ":parentguid2";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = parentGuid.ToByteArray();
                cmd.Parameters.Add(param);
                param = cmd.CreateParameter();
                param.ParameterName = ":distRecordId2";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)distRecordId;
                cmd.Parameters.Add(param);
                param = cmd.CreateParameter();
                param.ParameterName = ":hierarchytype2";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)hierarchyType;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":parentguid3";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = parentGuid.ToByteArray();
                cmd.Parameters.Add(param);
                param = cmd.CreateParameter();
                param.ParameterName = ":distRecordId3";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)distRecordId;
                cmd.Parameters.Add(param);

                // Binds :ret_cursor, which the reader below iterates. On the insert path
                // existing_row_id stays NULL, so no update runs and the single row is NULL. On the
                // update path the row is the old parent. If all five attempts hit a unique-key
                // clash (SQLCODE -1), results stays NULL and the block raises -20002. That error
                // surfaces from ExecuteReader, and any other insert error is re-raised as is.
                m_schemaWisdom.AddCursorParam(cmd);
                using (var reader = cmd.ExecuteReader())
                {
                    // A successful block returns exactly one row, so an empty cursor is treated as
                    // invalid data rather than as "no entry".
                    if (!reader.Read())
                    {
                        throw new InvalidDataException();
                    }

                    // A NULL value can only come from the insert branch, so the previous parent is
                    // reported as null.
                    if (reader.IsDBNull(0)) //insert
                    {
                        return new HierarchyUpdateResult(false, true, false, null);
                    }

                    // The UPDATE has already run at this point, even when the parent is unchanged,
                    // so the distribution record id is always overwritten with distRecordId.
                    var existingGuid = new Guid((byte[])reader.GetValue(0));
                    var unchanged = existingGuid.Equals(parentGuid);
                    // Example: with stored parent P, a request for P gives first flag false, third
                    // flag true and previous parent P; a request for Q gives first flag true and
                    // third flag false, still returning P. The second flag is false for both,
                    // marking that this was not an insert.
                    return new HierarchyUpdateResult(!unchanged, false, unchanged, existingGuid);
                }
            });
        }

        /// <summary>
        /// Deletes the object's rows in every hierarchy type; matching no row is not an error. This
        /// text is executed without FinalProcessStatement.
        /// </summary>
        public void RemoveFromCurrentHierarchy (IScopedConnection connection, Guid objectGuid) {
            ScopedCommand.Process (connection, cmd => {
                cmd.CommandText = "delete from rev_curr_hierarchy where o_objguid = :objguid";
                var param = cmd.CreateParameter ();
                param.ParameterName = ":objguid";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = objectGuid.ToByteArray ();
                cmd.Parameters.Add (param);
                cmd.ExecuteNonQuery ();
            });
        }

        /// <summary>
        /// Deletes only the row for the given hierarchy type and leaves the object's rows in other
        /// hierarchies in place.
        /// </summary>
        public void RemoveEntryFromCurrentHierarchy (IScopedConnection connection, Guid objectGuid, HierarchyType hierarchyType) {
            ScopedCommand.Process (connection, cmd => {
                cmd.CommandText = "delete from rev_curr_hierarchy where o_objguid = :objguid and o_hierarchytype = :hierarchytype";
                var param = cmd.CreateParameter ();
                param.ParameterName = ":objguid";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = objectGuid.ToByteArray ();
                cmd.Parameters.Add (param);
                param = cmd.CreateParameter ();
                param.ParameterName = ":hierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) hierarchyType;
                cmd.Parameters.Add (param);
                cmd.ExecuteNonQuery ();
            });
        }
    }
}
