/*
 * Reads and maintains a SQL Server table in which each row places one object under a parent within
 * one hierarchy type, along with a distribution record id. Every method passes its SQL to
 * ScopedCommand.Process with the caller's scoped connection. The callback fills in the command's
 * parameters and maps any result rows to CurrentHierarchyEntry objects. Hierarchy types and record
 * ids are sent and read as decimals, converted from and to the enum and ulong on each side.
 * RecordInCurrentHierarchy is the only method that inserts or moves rows, and it keys on object
 * guid plus hierarchy type. The two remove methods delete either by object alone or by object and
 * type.
 */
using System;
using System.Collections.Generic;
using System.Data;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.SqlServer
{
    /// <summary>
    /// Holds no fields, so one instance can serve any number of calls; all state lives in the table
    /// and in the connection each call receives.
    /// </summary>
    internal class CurrentHierarchyDaoImpl : ICurrentHierarchyDao
    {
        /// <summary>
        /// Returns every row whose parent guid equals parentGuid within the given hierarchy type,
        /// in whatever order the server returns them; a parent with no children yields an empty
        /// list, never null.
        /// </summary>
        public List<CurrentHierarchyEntry> SelectChildren(IScopedConnection connection, Guid parentGuid, HierarchyType hierarchyType)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = @"
                    select h.[o_parentguid], h.[o_objguid], h.[o_distrrecid], h.[o_hierarchytype]
                        from rev_curr_hierarchy h 
                        where h.[o_parentguid] = @parentGuid and h.[o_hierarchytype] = @hierarchytype
                        ";

                // Guid parameters carry an explicit DbType, while the hierarchy type parameter
                // below has none and is left to be inferred from the decimal value it holds.
                var param = cmd.CreateParameter();
                param.ParameterName = "@parentGuid";
                param.DbType = DbType.Guid;
                param.Direction = ParameterDirection.Input;
                param.Value = parentGuid;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@hierarchytype";
                param.Direction = ParameterDirection.Input;
                // The enum is cast to decimal to match the numeric type column; every method here
                // converts it the same way, so lookups and the merge that wrote a row agree on the
                // key.
                param.Value = (decimal)hierarchyType;
                cmd.Parameters.Add(param);

                using (var reader = cmd.ExecuteReader())
                {
                    var entries = new List<CurrentHierarchyEntry>();
                    while (reader.Read())
                    {
                        var distParentGuid = reader.GetGuid(0);
                        var objGuid = reader.GetGuid(1);
                        // Numeric columns come back as decimal and are cast to ulong; C# truncates
                        // any fraction and throws OverflowException for a negative or too-large
                        // value, which makes the whole call fail.
                        var distRecordId = (ulong)reader.GetDecimal(2);
                        var distType = (ulong)reader.GetDecimal(3);
                        // The type is taken from the row rather than from the argument, though the
                        // where clause makes the two equal.
                        var entry = new CurrentHierarchyEntry((HierarchyType)distType, distParentGuid, objGuid, distRecordId);
                        entries.Add(entry);
                    }
                    return entries;
                }
            });
        }

        /// <summary>
        /// Looks up where one object sits in one hierarchy type and returns null when the object
        /// has no row of that type.
        /// </summary>
        public CurrentHierarchyEntry SelectEntry(IScopedConnection connection, Guid objectGuid, HierarchyType hierarchyType)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = @"
                    select h.[o_parentguid], h.[o_objguid], h.[o_distrrecid], h.[o_hierarchytype]
                        from rev_curr_hierarchy h 
                        where h.[o_objguid] = @objGuid and h.[o_hierarchytype] = @hierarchytype
                        ";

                var param = cmd.CreateParameter();
                param.ParameterName = "@objGuid";
                param.DbType = DbType.Guid;
                param.Direction = ParameterDirection.Input;
                param.Value = objectGuid;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@hierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)hierarchyType;
                cmd.Parameters.Add(param);

                using (var reader = cmd.ExecuteReader())
                {
                    // Only the first row is read; the merge in RecordInCurrentHierarchy keys on
                    // this same object and type pair, so rows written through it give at most one
                    // match.
                    if (reader.Read())
                    {
                        var parentGuid = reader.GetGuid(0);
                        var distObjGuid = reader.GetGuid(1);
                        var distRecordId = (ulong)reader.GetDecimal(2);
                        var distType = (ulong)reader.GetDecimal(3);
                        return new CurrentHierarchyEntry((HierarchyType)distType, parentGuid, distObjGuid, distRecordId);
                    }
                    return null;
                }
            });
        }

        /// <summary>
        /// Starts from the children of parentGuid in ownHierarchyType and follows each child upward
        /// through joinedHierarchyType. It returns the topmost entry reached on each chain, with
        /// duplicates removed. Children with no entry in the joined hierarchy contribute nothing,
        /// so the list may be empty.
        /// </summary>
        public List<CurrentHierarchyEntry> SelectRootsInOtherHierarchyJoinedByChildren(IScopedConnection connection, Guid parentGuid, HierarchyType ownHierarchyType, HierarchyType joinedHierarchyType)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                // Children collects the child guids. HierarchyWalk joins each child to its own row
                // in the joined hierarchy at level 1, then keeps joining the current parent guid
                // to that parent's own row, adding one to the level, until a parent has no row.
                // NumberedDepth numbers each child's chain from the highest level down, so depth 1
                // marks the last row found. Example: child A has a joined row under X, X has a row
                // under R, and R has none; the walk yields (X, A) at level 1 and (R, X) at level
                // 2, so the entry for X with parent R is returned. If child B also leads to X,
                // distinct keeps one copy. A cycle, or a chain deeper than SQL Server's default
                // recursion limit of 100, makes the statement fail.
                cmd.CommandText = @"
                    with Children (childGuid) as
                        (
                        select h.o_objguid
                            from rev_curr_hierarchy h 
                            where h.o_parentguid = @parentGuid and h.[o_hierarchytype] = @ownHierarchytype
                        ),
                    HierarchyWalk (sourceGuid, parentGuid, childGuid, recId, level) as
                        (
                        select ch.childGuid, h.o_parentguid, h.o_objguid, h.o_distrrecid, 1
                            from Children ch
                            join rev_curr_hierarchy h on ch.childGuid = h.o_objguid and h.[o_hierarchytype] = @joinedHierarchyType

                        union all
                        select w.sourceGuid, h.o_parentguid, h.o_objguid, h.o_distrrecid, w.level + 1
                            from HierarchyWalk w
                            join rev_curr_hierarchy h on w.parentGuid = h.o_objguid and h.[o_hierarchytype] = @joinedHierarchyType
                        ),
                    NumberedDepth (parentGuid, childGuid, recId, depth) as
                        (
                        select h.parentGuid, h.childGuid, h.recId,
                               row_number() over (partition by h.sourceGuid order by h.level desc) depth
                            from HierarchyWalk h
                        ),
                    RootEntries (parentGuid, childGuid, recId) as
                        (
                        select distinct h.parentGuid, h.childGuid, h.recId
                            from NumberedDepth h
                            where h.depth = 1
                        )
                    select parentGuid, childGuid, recId
                    from RootEntries;
                        ";

                var param = cmd.CreateParameter();
                param.ParameterName = "@parentGuid";
                param.DbType = DbType.Guid;
                param.Direction = ParameterDirection.Input;
                param.Value = parentGuid;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@ownHierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)ownHierarchyType;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@joinedHierarchyType";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)joinedHierarchyType;
                cmd.Parameters.Add(param);

                using (var reader = cmd.ExecuteReader())
                {
                    var entries = new List<CurrentHierarchyEntry>();
                    while (reader.Read())
                    {
                        var distParentGuid = reader.GetGuid(0);
                        var objGuid = reader.GetGuid(1);
                        var distRecordId = (ulong)reader.GetDecimal(2);
                        // The query does not select the type column, so each entry is stamped with
                        // joinedHierarchyType, the only type the recursive joins admit.
                        var entry = new CurrentHierarchyEntry(joinedHierarchyType, distParentGuid, objGuid, distRecordId);
                        entries.Add(entry);
                    }
                    return entries;
                }
            });
        }

        /// <summary>
        /// Inserts or moves the placement of objectGuid in one hierarchy type, then reports the
        /// outcome by comparing the previous parent with the new one.
        /// </summary>
        public HierarchyUpdateResult RecordInCurrentHierarchy(IScopedConnection connection, Guid objectGuid, HierarchyType hierarchyType,
                                                              Guid parentGuid, ulong distRecordId)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                // The merge matches on object guid and hierarchy type: a match overwrites the
                // parent and record id, and no match inserts a new row. UPDLOCK takes update locks
                // on the target rows it reads, held until the enclosing transaction ends. The
                // output clause returns the parent guid the row had before, which is null for an
                // inserted row.
                cmd.CommandText = @"
                            merge rev_curr_hierarchy with (UPDLOCK) as target 
                            using (values (@objguid, @parentguid, @distRecordId, @hierarchytype)) 
                                as source ([o_objguid], [o_parentguid], [o_distrrecid], [o_hierarchytype]) 
                                on target.[o_objguid] = source.[o_objguid] and target.[o_hierarchytype] = source.[o_hierarchytype]
                            when matched then
                                update set target.[o_parentguid] = source.[o_parentguid], target.[o_distrrecid] = source.[o_distrrecid]
                            when not matched then 
                                insert ([o_objguid], [o_parentguid], [o_distrrecid], [o_hierarchytype]) 
                                values (source.[o_objguid], source.[o_parentguid], source.[o_distrrecid], source.[o_hierarchytype])
                            output deleted.[o_parentguid];";

                var param = cmd.CreateParameter();
                param.ParameterName = "@objguid";
                param.DbType = DbType.Guid;
                param.Direction = ParameterDirection.Input;
                param.Value = objectGuid;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@hierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)hierarchyType;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@parentguid";
                param.DbType = DbType.Guid;
                param.Direction = ParameterDirection.Input;
                param.Value = parentGuid;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@distRecordId";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)distRecordId;
                cmd.Parameters.Add(param);

                using (var reader = cmd.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        // A null previous parent means the merge took the insert branch.
                        if (reader.IsDBNull(0))
                        {
                            return new HierarchyUpdateResult(wasUpdated: false, wasInserted: true, wasSame: false, previousValue: null);
                        }
                        var parentGuidPrev = reader.GetGuid(0);
                        // Comparing parents only: with stored parent P and a call passing parent P
                        // and record id 7, the result has wasSame true, wasUpdated false and
                        // previousValue P, yet the row's record id has still been overwritten with
                        // 7.
                        var parentUnchanged = parentGuidPrev.Equals(parentGuid);
                        var update = new HierarchyUpdateResult(wasUpdated: !parentUnchanged, 
                                                               wasInserted: false,
                                                               wasSame: parentUnchanged,
                                                               previousValue: parentGuidPrev);
                        return update;
                    }
                    // If the merge produces no output row, neither outcome can be reported, so an
                    // InvalidDataException is thrown instead of a result.
                    throw new System.IO.InvalidDataException();
                }
            });
        }

        /// <summary>
        /// Deletes the object's rows in every hierarchy type; an object with no rows deletes
        /// nothing and raises no error.
        /// </summary>
        public void RemoveFromCurrentHierarchy(IScopedConnection connection, Guid objectGuid)
        {
            ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = "delete from rev_curr_hierarchy where [o_objguid] = @objguid;";
                var param = cmd.CreateParameter();
                param.ParameterName = "@objguid";
                param.DbType = DbType.Guid;
                param.Direction = ParameterDirection.Input;
                param.Value = objectGuid;
                cmd.Parameters.Add(param);

                cmd.ExecuteNonQuery();
            });
        }

        /// <summary>
        /// Deletes only the object's row in the given type and leaves its placements in other
        /// hierarchy types intact.
        /// </summary>
        public void RemoveEntryFromCurrentHierarchy(IScopedConnection connection, Guid objectGuid, HierarchyType hierarchyType)
        {
            ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = "delete from rev_curr_hierarchy where [o_objguid] = @objguid and [o_hierarchytype] = @hierarchytype;";
                var param = cmd.CreateParameter();
                param.ParameterName = "@objguid";
                param.DbType = DbType.Guid;
                param.Direction = ParameterDirection.Input;
                param.Value = objectGuid;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "@hierarchytype";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)hierarchyType;
                cmd.Parameters.Add(param);

                cmd.ExecuteNonQuery();
            });
        }
    }
}
