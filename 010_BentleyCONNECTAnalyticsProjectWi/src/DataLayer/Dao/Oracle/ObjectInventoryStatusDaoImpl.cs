/*
 * Tracks inventory progress per object type in rev_inventory_status. Each row holds a completion
 * flag, up to three last-seen ids kept as text, processed and expected counts, and a maximum union
 * ordinal. InitInventoryProgress creates a type's row once, and RecordInventoryProgress moves its
 * checkpoint forward only if the stored last ids still equal what the caller last saw.
 * RecordInventoryComplete sets the flag and clears the checkpoint. Ids are written as text: GUIDs
 * in lowercase "D" form, DateTimes in round-trip "o" form and integers as decimal digits.
 * GetObjectStatus reads them back by looking for ':' and then '-'. GetCompleteUnionOrdinal yields
 * a usable ordinal only when every listed type has one recorded.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Globalization;
using System.Linq;
using System.Text;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.Oracle
{
    class ObjectInventoryStatusDaoImpl : IObjectInventoryStatusDao
    {
        /// <summary>
        /// Oracle schema helper used to finish statements, add cursor parameters, fix parameter
        /// binding and map table names.
        /// </summary>
        private readonly ISchemaWisdom m_schemaWisdom = SchemaWisdomFactory.GetWisdom(DatabaseType.Oracle);
        /// <summary>
        /// Returns null when no row exists for typeId. lastIds is null when o_lastid1 is NULL;
        /// otherwise it holds three values, with an empty ObjectIdVal for each NULL column.
        /// </summary>
        public ObjectInventoryStatusDaoEntry GetObjectStatus(IScopedConnection connection, ulong typeId)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = "SELECT o_iscomplete, o_lastid1, o_lastid2, o_lastid3 FROM rev_inventory_status WHERE o_objtypeid = :typeid";

                var param = cmd.CreateParameter();
                param.ParameterName = ":typeid";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)typeId;
                cmd.Parameters.Add(param);

                using (DbDataReader reader = cmd.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        // Only "Y", in any case, counts as complete; any other text reads as
                        // false.
                        bool isComplete = string.Equals(reader.GetString(0), "Y", StringComparison.InvariantCultureIgnoreCase);
                        ulong id = typeId;
                        bool isComplete2 = isComplete;
                        // Column ordinal 1 is o_lastid1, because ordinal 0 is the flag. NULL
                        // columns are first turned into the text "null" and then into an empty
                        // ObjectIdVal. ':' is tested before '-' because a round-trip date string
                        // contains both characters, while a "D" GUID has dashes but no colon. Text
                        // with neither character is parsed as a ulong.
                        ObjectIdVal[] lastIds = reader.IsDBNull(1) ? null
                             : new[] { 1, 2, 3 }.Select(i => reader.IsDBNull(i) ? "null" : reader.GetString(i))
                             .Select(s =>
                             s == "null" ? new ObjectIdVal() :
                             s.Contains(':') ? new ObjectIdVal(DateTime.Parse(s, null, DateTimeStyles.RoundtripKind)) :
                             s.Contains('-') ? new ObjectIdVal(Guid.Parse(s)) : new ObjectIdVal(Convert.ToUInt64(s))
                             ).ToArray();
                        return new ObjectInventoryStatusDaoEntry(id, isComplete2, lastIds);
                    }
                }

                return null;
            });
        }

        /// <summary>
        /// Maps every type id in the table to its completion flag. Dictionary.Add throws if a type
        /// id appears twice.
        /// </summary>
        public Dictionary<ulong, bool> GetIsCompletedForKnownObjects(IScopedConnection connection)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = @"SELECT o_objtypeid, o_iscomplete FROM rev_inventory_status";

                Dictionary<ulong, bool> result = new Dictionary<ulong, bool>();

                using (DbDataReader reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        result.Add((ulong)reader.GetDecimal(0), string.Equals(reader.GetString(1), "Y", StringComparison.InvariantCultureIgnoreCase));
                    }
                }

                return result;
            });
        }

        /// <summary>
        /// Returns (processed, expected) summed over all types. SUM over an empty table yields
        /// NULL, which is reported as (0, 0). Only the first sum is checked for NULL.
        /// </summary>
        public Tuple<ulong, ulong> GetProgress(IScopedConnection connection)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = @"SELECT SUM(o_count_processed), SUM(o_count_expected) FROM rev_inventory_status";

                using (DbDataReader reader = cmd.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        if (reader.IsDBNull(0))
                        {
                            return Tuple.Create(0ul, 0ul);
                        }

                        return Tuple.Create((ulong)reader.GetDecimal(0), (ulong)reader.GetDecimal(1));
                    }
                }

                return Tuple.Create(0ul, 0ul);
            });

        }

        /// <summary>
        /// Creates the row for typeId with its flag set to 'N', a processed count of 0 and an
        /// expected count equal to the table's current row count. It returns true only if this call
        /// inserted the row. If the row already exists, nothing is inserted, the existing counts
        /// are left as they are, and the method returns false.
        /// </summary>
        public bool InitInventoryProgress(IScopedConnection connection, ulong typeId, HookedTable table)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                var qryFmt =
        @"
                    BEGIN
                    INSERT INTO rev_inventory_status 
                            (o_objtypeid, o_iscomplete, o_count_processed, o_count_expected) 
                    SELECT :typeid, N'N', 0, (SELECT COUNT(*) FROM {0}) FROM DUAL
                    WHERE NOT EXISTS (SELECT NULL FROM rev_inventory_status WHERE o_objtypeid = :typeid);
                    :wasDone := case when SQL%ROWCOUNT = 1 then N'Y' else N'N' end;
                    END;";

                // The table name is placed into the SQL as text, because identifiers cannot be
                // bound as parameters.
                string qry = string.Format(qryFmt, table.Name);
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement(qry);
                var param = cmd.CreateParameter();
                param.ParameterName = ":typeid";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)typeId;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":wasDone";
                param.DbType = DbType.String;
                // Size 2 gives the output parameter room for the one-character 'Y' or 'N' result.
                param.Size = 2;
                param.Direction = ParameterDirection.Output;
                cmd.Parameters.Add(param);

                cmd.ExecuteNonQuery();
                return string.Equals(param.Value as string, "Y", StringComparison.InvariantCultureIgnoreCase);
            });
        }

        /// <summary>
        /// Works as a compare-and-set: it writes the new last ids and adds countProcessed only when
        /// the stored ids still equal prevLastIds. When prevLastIds is null, it writes only if
        /// o_lastid1 is NULL, which is the first batch. For example, with stored ids ("42", NULL,
        /// NULL) and prevLastIds [42, empty, empty], new ids [57, …] and a count of 15, the row is
        /// updated, 15 is added and the method returns true. If the row has already moved on to 57,
        /// the WHERE matches nothing, nothing changes and the method returns false.
        /// </summary>
        public bool RecordInventoryProgress(IScopedConnection connection, ulong typeId, ObjectIdVal[] objectIds, ObjectIdVal[] prevLastIds, ulong countProcessed)
        {
            if (objectIds == null)
            {
                throw new ArgumentNullException("objectIds");
            }
            if (objectIds.Length != 3)
            {
                throw new ArgumentException("objectIds must have 3 values");
            }
            if (prevLastIds != null && prevLastIds.Length != 3)
            {
                throw new ArgumentException("prevLastIds must have 3 values");
            }

            return ScopedCommand.Process(connection, cmd =>
            {
                var param = cmd.CreateParameter();
                param.ParameterName = ":typeid";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)typeId;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":countProcessed";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)countProcessed;
                cmd.Parameters.Add(param);

                StringBuilder sb = new StringBuilder();

                int pos;
                // These string forms must stay in step with the parsing in GetObjectStatus, or a
                // checkpoint that is written cannot be read back or compared.
                for (pos = 0; pos < 3; pos++)
                {
                    param = cmd.CreateParameter();
                    param.ParameterName = string.Format(":objid{0}", pos + 1);
                    param.DbType = DbType.String;
                    param.Direction = ParameterDirection.Input;
                    if (objectIds[pos].Guid != null)
                    {
                        param.Value = objectIds[pos].Guid.Value.ToString("D").ToLowerInvariant();
                    }
                    else if (objectIds[pos].DateTime != null)
                    {
                        param.Value = objectIds[pos].DateTime.Value.ToString("o");
                    }
                    else if (objectIds[pos].Id != null)
                    {
                        param.Value = objectIds[pos].Id.Value.ToString();
                    }
                    else
                    {
                        // An empty ObjectIdVal is stored as NULL, and GetObjectStatus reads it
                        // back as an empty value.
                        param.Value = DBNull.Value;
                    }
                    cmd.Parameters.Add(param);
                }


                sb.AppendLine(@"UPDATE rev_inventory_status
                                    SET o_lastid1 = :objid1, o_lastid2 = :objid2, o_lastid3 = :objid3, o_count_processed = o_count_processed + :countProcessed
                                    WHERE o_objtypeid = :typeid");

                // Without previous ids only the first column is checked, so a row that already has
                // any checkpoint is not overwritten.
                if (prevLastIds == null)
                {
                    sb.AppendLine(" AND o_lastid1 is null");
                }
                else
                {
                    for (pos = 0; pos < 3; pos++)
                    {
                        // An empty previous value is matched with IS NULL, because "= NULL" never
                        // matches in SQL.
                        if (prevLastIds[pos].IsNull)
                        {
                            sb.AppendFormat(" AND o_lastid{0} IS NULL", pos + 1);
                        }
                        else
                        {
                            sb.AppendFormat(" AND o_lastid{0} = :lastid{0}", pos + 1);
                            param = cmd.CreateParameter();
                            param.ParameterName = string.Format(":lastid{0}", pos + 1);
                            param.DbType = DbType.AnsiStringFixedLength;
                            // 36 is the length of a GUID in "D" form.
                            param.Size = 36;
                            param.Direction = ParameterDirection.Input;
                            if (prevLastIds[pos].Guid != null)
                            {
                                param.Value = prevLastIds[pos].Guid.Value.ToString("D").ToLowerInvariant();
                            }
                            else if (prevLastIds[pos].DateTime != null)
                            {
                                param.Value = prevLastIds[pos].DateTime.Value.ToString("o");
                            }
                            else if (prevLastIds[pos].Id != null)
                            {
                                param.Value = prevLastIds[pos].Id.Value.ToString();
                            }
                            cmd.Parameters.Add(param);
                        }
                    }
                }

                // The output is filled with 'Y' only when the UPDATE touched a row, so a missed
                // WHERE leaves it without a 'Y' and the method returns false.
                sb.AppendLine(" RETURNING N'Y' INTO :wasDone");

                param = cmd.CreateParameter();
                param.ParameterName = ":wasDone";
                param.DbType = DbType.String;
                param.Size = 2;
                param.Direction = ParameterDirection.Output;
                cmd.Parameters.Add(param);

                cmd.CommandText = m_schemaWisdom.FinalProcessStatement(sb.ToString());
                m_schemaWisdom.FixParameterBinding(cmd);

                cmd.ExecuteNonQuery();
                return string.Equals(param.Value as string, "Y", StringComparison.InvariantCultureIgnoreCase);
            });
        }

        /// <summary>
        /// Sets the type to complete with no condition, adds the final count and clears all three
        /// last ids. After this, GetObjectStatus returns null lastIds, and RecordInventoryProgress
        /// with null prevLastIds would match the row again.
        /// </summary>
        public void RecordInventoryComplete(IScopedConnection connection, ulong typeId, ulong countProcessed)
        {
            ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = "UPDATE rev_inventory_status SET o_iscomplete = N'Y', o_lastid1 = null, o_lastid2 = null, o_lastid3 = null, o_count_processed = o_count_processed + :countProcessed WHERE o_objtypeid = :typeid";

                var param = cmd.CreateParameter();
                param.ParameterName = ":countProcessed";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)countProcessed;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":typeid";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)typeId;
                cmd.Parameters.Add(param);
                cmd.ExecuteNonQuery();
            });
        }

        /// <summary>
        /// Stores maxOrdinalNo for one type. A typeId with no row updates nothing.
        /// </summary>
        public void RecordMaxUnionOrdinal(IScopedConnection connection, ulong typeId, ulong maxOrdinalNo)
        {
            ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = "UPDATE rev_inventory_status SET o_maxunionordinal =  :maxUnionOrdinal WHERE o_objtypeid = :typeid";

                var param = cmd.CreateParameter();
                param.ParameterName = ":maxUnionOrdinal";
                param.DbType = DbType.Decimal;
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)maxOrdinalNo;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = ":typeid";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)typeId;
                cmd.Parameters.Add(param);

                cmd.ExecuteNonQuery();
            });
        }

        /// <summary>
        /// Sets o_maxunionordinal for the types whose tables are currently empty and returns those
        /// type ids. One PL/SQL block UNION ALLs one SELECT per non-pseudo table, each yielding the
        /// type id only when that table has no rows. It bulk-collects the ids into rev_id_tt,
        /// updates those rows and returns the ids through :ret_cursor. For example, with table A
        /// (type 3) empty and table B (type 4) holding rows, only row 3 is updated and the method
        /// returns {3}.
        /// </summary>
        public HashSet<ulong> RecordMaxUnionOrdinalsForEmptyTables(IScopedConnection connection, IDictionary<string, ulong> objectTypeMap, IEnumerable<HookedTableEntry> tables, ulong maxOrdinalNo)
        {
            var sb = new StringBuilder();

            sb.AppendLine(
                @"
                    DECLARE
                        emptyones rev_id_tt;
                    BEGIN
                        SELECT src.o_objtypeid BULK COLLECT INTO emptyones
                        FROM (");

            int count = 0;
            foreach (var t in tables.Where(t => !t.TableInfo.IsPseudoTable))
            {
                if (count++ > 0)
                {
                    sb.AppendLine("UNION ALL");
                }
                // objectTypeMap throws KeyNotFoundException for an object type that is not mapped.
                // Table names come from GetRevTableName and are inserted as text.
                sb.AppendFormat("SELECT {0} o_objtypeid FROM DUAL WHERE NOT EXISTS (SELECT NULL FROM {1})\n", objectTypeMap[t.ObjectType], m_schemaWisdom.GetRevTableName(t.TableInfo.Name));
            }
            sb.AppendLine(") src;");

            // With no real tables, the subquery would be empty and the SQL invalid, so an empty
            // set is returned without touching the database.
            if (count == 0)
            {
                return new HashSet<ulong>();
            }

            sb.AppendLine(@"
                    UPDATE rev_inventory_status SET o_maxunionordinal = :maxUnionOrdinal
                    WHERE o_objtypeid IN (SELECT * FROM TABLE(CAST (emptyones AS rev_id_tt)));
                    OPEN :ret_cursor FOR SELECT * FROM TABLE(CAST (emptyones AS rev_id_tt));
                    END;");

            HashSet<ulong> results = new HashSet<ulong>();

            ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = m_schemaWisdom.FinalProcessStatement(sb.ToString());
                var param = cmd.CreateParameter();
                param.ParameterName = ":maxUnionOrdinal";
                param.DbType = DbType.Decimal;
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)maxOrdinalNo;
                cmd.Parameters.Add(param);

                m_schemaWisdom.AddCursorParam(cmd);

                using (var reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        results.Add((ulong)reader.GetDecimal(0));
                    }
                }
            });

            return results;
        }

        /// <summary>
        /// Reports whether every listed type has a union ordinal and, if so, returns the smallest
        /// of them. The row order puts NULL ordinals first and then sorts ascending, and only the
        /// first row is read. For example, ordinals {10, 7} give 7 and true, while {10, NULL} put
        /// the NULL first and give 0 and false. No matching rows, or no real tables, also give 0
        /// and false.
        /// </summary>
        public bool GetCompleteUnionOrdinal(IScopedConnection connection, IDictionary<string, ulong> objectTypeMap, IEnumerable<HookedTableEntry> tables, out ulong maxSafeOrdinalNo)
        {
            // The results go into locals because a lambda cannot capture an out parameter, and
            // they are copied out once the command has run.
            ulong maxSafeOrdinalNo1 = 0;
            bool isInvComplete = false;
            // The type ids are numeric, and the comma-joined list is placed straight into the IN
            // clause.
            string types = string.Join(",", tables.Where(t => !t.TableInfo.IsPseudoTable).Select(t => objectTypeMap[t.ObjectType].ToString()));
            if (types.Length == 0)
            {
                maxSafeOrdinalNo = maxSafeOrdinalNo1;
                return isInvComplete;
            }

            ScopedCommand.Process(connection, cmd =>
            {
                string qry = string.Format(@"SELECT t.ord
                                        FROM 
                                          (
                                            SELECT o_maxunionordinal ord,
                                                ROW_NUMBER() OVER (ORDER BY (CASE WHEN o_maxunionordinal IS NULL THEN 0 ELSE 1 END) ASC,
                                                o_maxunionordinal ASC) r_nr
                                            FROM rev_inventory_status where o_objtypeid in ({0})
                                          ) t
                                        WHERE t.r_nr = 1", types);

                cmd.CommandText = qry;

                using (DbDataReader reader = cmd.ExecuteReader())
                {
                    if (reader.Read() && !reader.IsDBNull(0))
                    {
                        maxSafeOrdinalNo1 = (ulong)reader.GetDecimal(0);
                        isInvComplete = true;
                    }
                }
            });
            maxSafeOrdinalNo = maxSafeOrdinalNo1;
            return isInvComplete;
        }
    }
}
