/*
 * Maps object type names to numeric ids in the rev_object_types table on SQL Server, creating rows
 * for names not yet stored. The single-name path runs a plain select first and falls back to a
 * merge under an exclusive table lock only when no id comes back. The batch path reads the whole
 * table once and matches rows against the requested names case-insensitively. It then inserts any
 * names still missing in one merge and adds the ids from that merge's output rows. Every query
 * runs through ScopedCommand.Process on the caller's connection.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.SqlServer
{
    /// <summary>
    ///  AsBuilt Drawing Object Types DAO.
    /// </summary>
    internal class ObjectTypesDaoImpl : IObjectTypesDao
    {
        #region method GetObjectTypeRecord

        /// <summary>
        /// Gets a new object type entry from a Repository.
        /// </summary>
        /// <param name="connection">Enclosing connection.</param>
        /// <param name="objectTypeName">The object type name to retrieve.</param>
        /// <returns>Returns a reaord Id if the record already exists, otherwise null.</returns>
        private UInt64? GetObjectTypeRecord(IScopedConnection connection, String objectTypeName)
        {
            // Yields null both when no row has this name and when the stored id is NULL, so the
            // caller goes on to create the record in either case.
            return ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = "select [o_objtypeid] from [rev_object_types] where [o_objtypename] = @typename;";
                DbParameter typenameParam = cmd.CreateParameter();
                typenameParam.ParameterName = "@typename";
                typenameParam.DbType = DbType.String;
                typenameParam.Direction = ParameterDirection.Input;
                typenameParam.Value = objectTypeName;
                cmd.Parameters.Add(typenameParam);

                using (DbDataReader rdr = cmd.ExecuteReader())
                {
                    // Uninserted record returns nothing.
                    if (rdr.Read() && !rdr.IsDBNull(0))
                    {
                        // The id column is read as decimal and converted to UInt64, and this
                        // explicit conversion throws OverflowException for a negative or oversized
                        // value.
                        return (UInt64)rdr.GetDecimal(0);
                    }

                    // the record does not exist
                    return (UInt64?)null;
                }
            });
        }
        
        #endregion

        #region method MakeOjectTypeRecord

        /// <summary>
        /// Makes a new object type entry in a Repository.##
        /// </summary>
        /// <param name="connection">Enclosing connection.</param>
        /// <param name="objectTypeName">The object type name to create.</param>
        /// <returns>Record Id.</returns>
        private UInt64 MakeOjectTypeRecord(IScopedConnection connection, String objectTypeName)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                // The exclusive table lock keeps two concurrent callers from both missing the
                // match and inserting the same name. On a match, the update only copies the
                // existing id into @idParam and leaves the row as it is. On an insert, @idParam
                // stays NULL, so ISNULL falls back to SCOPE_IDENTITY(), the identity value the
                // insert just created. For example, an existing name with id 7 returns 7, and a
                // new name returns its new identity.
                cmd.CommandText =
                    "\r\n                    merge rev_object_types with (TABLOCKX) as target " +
                    "\r\n                    using (values (@typename)) " +
                    "\r\n                        as source ([o_objtypename]) " +
                    "\r\n                        on target.[o_objtypename] = source.[o_objtypename]" +
                    "\r\n                    when matched then " +
                    "\r\n                        update set @idParam = target.[o_objtypeid]" +
                    "\r\n                    when not matched then " +
                    "\r\n                        insert ( [o_objtypename] ) " +
                    "\r\n                        values ( source.[o_objtypename]);" +
                    "\r\n                    set @idParam = ISNULL( @idParam, SCOPE_IDENTITY());";

                DbParameter typenameParam = cmd.CreateParameter();
                typenameParam.ParameterName = "@typename";
                typenameParam.DbType = DbType.String;
                typenameParam.Direction = ParameterDirection.Input;
                typenameParam.Value = objectTypeName;
                cmd.Parameters.Add(typenameParam);

                DbParameter result = cmd.CreateParameter();
                result.ParameterName = "@idParam";
                result.DbType = DbType.Decimal;
                result.Direction = ParameterDirection.Output;
                cmd.Parameters.Add(result);

                cmd.ExecuteNonQuery();

                // The output value arrives as a boxed decimal, so it is unboxed to Decimal before
                // the UInt64 conversion; unboxing straight to UInt64 would throw
                // InvalidCastException.
                return (UInt64)(Decimal)result.Value;
            });
        }
        
        #endregion

        #region IObjectTypesDao Members

        /// <summary>
        /// Gets a new object type entry from a Repository or makes one if it doesn't exist.##
        /// </summary>
        /// <param name="connection">Enclosing connection.</param>
        /// <param name="objectTypeName">The object type name to retrieve.</param>
        /// <returns>Returns a reaord Id if the record already exists, otherwise creates the record.</returns>
        public UInt64 EnsureObjectTypeRecord(IScopedConnection connection, String objectTypeName)
        {
            // The cheap read runs first so the locking merge only happens for unknown names. If
            // another writer adds the name between the two calls, the merge's matched branch
            // returns that row's id.
            var result = GetObjectTypeRecord(connection, objectTypeName);
            return result.HasValue ? result.Value : MakeOjectTypeRecord(connection, objectTypeName);
        }


        #endregion

        /// <summary>
        /// Returns ids for the distinct ObjectType values of every hooked table, in a dictionary
        /// with a case-insensitive comparer.
        /// </summary>
        public IDictionary<string, ulong> EnsureObjectTypeRecords(IScopedConnection connection, HookedTableCollection tableCollection)
        {
            var objectTypeNames = tableCollection.All.Select(t => t.ObjectType).ToList();

            // Copy to set for fast searching:
            var typeNamesWanted = new HashSet<string>(objectTypeNames, StringComparer.OrdinalIgnoreCase);
            var results = new Dictionary<string, ulong>(StringComparer.OrdinalIgnoreCase);
            // With no tables the method returns an empty dictionary and sends no SQL at all.
            if (objectTypeNames.Count < 1)
                return results;

            ScopedCommand.Process(connection, cmd =>
            {
                // Loading every row serves any number of names with one query; rows whose names
                // were not requested are skipped. Keys take the database's spelling, so callers
                // depend on the dictionary's case-insensitive comparer when they look them up.
                cmd.CommandText = "select [o_objtypename], [o_objtypeid] from [rev_object_types];";

                using (DbDataReader rdr = cmd.ExecuteReader())
                {
                    while (rdr.Read())
                    {
                        string presentTypeName = rdr.GetString(0);
                        if (typeNamesWanted.Contains(presentTypeName))
                        {
                            UInt64 presentTypeRecordId = (UInt64)rdr.GetDecimal(1);
                            results[presentTypeName] = presentTypeRecordId;
                        }
                    }
                }
            });

            // did we find everything?
            if (results.Count == typeNamesWanted.Count)
                return results;

            // we didn't, so make the missing records:
            var missingTypes = typeNamesWanted.Where(t => results.ContainsKey(t) == false).ToList();
            
            // This merge only runs when some requested name had no row, and it covers just the
            // names in missingTypes.
            ScopedCommand.Process(connection, cmd =>
            {
                var sourceTable = new System.Text.StringBuilder();

                sourceTable.AppendLine(
                    "\r\n                    merge [rev_object_types] with (TABLOCKX) as target " +
                    "\r\n                    using (");
                // Each missing name becomes its own parameter in a union all source. For two names
                // the source reads "select @typename0 union all select @typename1", bound to the
                // first and second entries of missingTypes.
                for (int i = 0; i < missingTypes.Count; i++)
                {
                    if (i > 0)
                        sourceTable.AppendLine("union all");
                    sourceTable.AppendFormat("select @typename{0}\r\n", i);
                    DbParameter typenameParam = cmd.CreateParameter();
                    typenameParam.ParameterName = String.Format("@typename{0}", i);
                    typenameParam.DbType = DbType.String;
                    typenameParam.Direction = ParameterDirection.Input;
                    typenameParam.Value = missingTypes[i];
                    cmd.Parameters.Add(typenameParam);
                }
                // There is no matched branch, so existing rows stay untouched, and the output
                // clause returns one row per inserted name.
                sourceTable.AppendLine(
                    "\r\n                         ) as source ([o_objtypename]) " +
                    "\r\n                        on target.[o_objtypename] = source.[o_objtypename]" +
                    "\r\n                    when not matched then " +
                    "\r\n                        insert ( [o_objtypename] ) " +
                    "\r\n                        values ( source.[o_objtypename])" +
                    "\r\n                    output inserted.[o_objtypename], inserted.[o_objtypeid];");

                cmd.CommandText = sourceTable.ToString();

                using (DbDataReader rdr = cmd.ExecuteReader())
                {
                    while (rdr.Read())
                    {
                        string presentTypeName = rdr.GetString(0);
                        // Each output row adds its inserted name and new id to the results, with
                        // the same decimal-to-UInt64 conversion as the read loop.
                        UInt64 presentTypeRecordId = (UInt64)rdr.GetDecimal(1);
                        results[presentTypeName] = presentTypeRecordId;
                    }
                }
            });

            // Holds the ids found by the first read together with those added from the merge
            // output.
            return results;
        }
    }
}
