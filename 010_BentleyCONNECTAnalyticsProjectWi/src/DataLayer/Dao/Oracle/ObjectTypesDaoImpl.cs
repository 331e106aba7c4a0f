/*
 * Looks up or creates rows in rev_object_types that map an object type name to a numeric id taken
 * from the rev_object_id_seq sequence. EnsureObjectTypeRecord handles a single name: it runs a
 * parameterized select first and falls back to the PL/SQL insert block only when no row is found.
 * EnsureObjectTypeRecords reads the whole table once, keeps the rows whose names are wanted, and
 * creates the missing ones one by one. The insert block tolerates a duplicate-name insert by
 * reading back the existing id, so two callers creating the same name at the same time both get
 * one id.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.Oracle
{
    internal class ObjectTypesDaoImpl : IObjectTypesDao
    {
        /// <summary>
        /// Oracle schema helper; the PL/SQL text in MakeOjectTypeRecord passes through its
        /// FinalProcessStatement before it is executed.
        /// </summary>
        private readonly ISchemaWisdom m_schemaWisdom = SchemaWisdomFactory.GetWisdom(DatabaseType.Oracle);

        /// <summary>
        /// Returns the id stored for an exact name match, or null when no row matches or the id
        /// column is null. The id comes back as an Oracle number, so it is read as a decimal and
        /// narrowed to ulong.
        /// </summary>
        private ulong? GetObjectTypeRecord(IScopedConnection connection, string objectTypeName)
        {
            return ScopedCommand.Process<ulong?>(connection, cmd =>
                    {
                        cmd.CommandText =
                            "select o_objtypeid from rev_object_types where o_objtypename = :typename";

                        var dbParam = cmd.CreateParameter();
                        dbParam.ParameterName = ":typename";
                        dbParam.DbType = DbType.String;
                        dbParam.Direction = ParameterDirection.Input;
                        dbParam.Value = objectTypeName;
                        cmd.Parameters.Add(dbParam);
                        using (var reader = cmd.ExecuteReader())
                        {
                            if (reader.Read() && !reader.IsDBNull(0))
                            {
                                return (ulong) reader.GetDecimal(0);
                            }
                        }

                        return null;
                    });
        }

        /// <summary>
        /// Inserts a new type row and returns its id through the :idParam output parameter. SQLCODE
        /// -1 is Oracle's unique-constraint violation. Only that error makes the block select the
        /// id of the row that already holds the name. Any other error is re-raised to the caller.
        /// </summary>
        private ulong MakeOjectTypeRecord(IScopedConnection connection, string objectTypeName)
        {
            return ScopedCommand.Process<ulong>(connection, cmd =>
                    {
                        cmd.CommandText =
                            m_schemaWisdom.FinalProcessStatement(
                                @"
                    BEGIN
                    INSERT INTO rev_object_types (o_objtypeid, o_objtypename) VALUES(rev_object_id_seq.NextVal, :typename);
                    SELECT rev_object_id_seq.CurrVal INTO :idParam FROM DUAL;
                        EXCEPTION
                           WHEN OTHERS THEN
                              IF SQLCODE != -1 THEN
                                 RAISE;
                              END IF;
                           SELECT o_objtypeid INTO :idParam FROM rev_object_types WHERE o_objtypename = :typename;
                           IF sql%rowcount <> 1 THEN
                                RAISE_APPLICATION_ERROR (-20001, 'type doesn''t exist!');
                           END IF;
                        END;");

                        var dbParam = cmd.CreateParameter();
                        dbParam.ParameterName = ":typename";
                        dbParam.DbType = DbType.String;
                        dbParam.Direction = ParameterDirection.Input;
                        dbParam.Value = objectTypeName;
                        cmd.Parameters.Add(dbParam);

                        dbParam = cmd.CreateParameter();
                        dbParam.ParameterName = ":idParam";
                        dbParam.DbType = DbType.Decimal;
                        dbParam.Direction = ParameterDirection.Output;
                        cmd.Parameters.Add(dbParam);

                        cmd.ExecuteNonQuery();
                        // The output value is unboxed as decimal before it is converted, because
                        // unboxing must name the exact boxed type; casting a boxed decimal
                        // straight to ulong would throw InvalidCastException.
                        var newTypeId = (ulong) (decimal) dbParam.Value;

                        return newTypeId;
                    });
        }

        /// <summary>
        /// Check-then-create: if another session inserts the name between the two calls, the
        /// duplicate handling in the insert block still returns that row's id.
        /// </summary>
        public ulong EnsureObjectTypeRecord(IScopedConnection connection, string objectTypeName)
        {
            var existingId = GetObjectTypeRecord(connection, objectTypeName);
            if (existingId.HasValue)
            {
                return existingId.Value;
            }

            return MakeOjectTypeRecord(connection, objectTypeName);
        }

        /// <summary>
        /// Returns a case-insensitive map from each wanted object type name to its id, and creates
        /// rows for any names the table lacks.
        /// </summary>
        public IDictionary<string, ulong> EnsureObjectTypeRecords(IScopedConnection connection,
            HookedTableCollection tableCollection)
        {
            var typeNamesWanted = tableCollection.All.Select(t => t.ObjectType).ToList();
            // Names are matched against table rows without regard to case, so a stored "doc"
            // satisfies a wanted "Doc". The dictionary then keys that entry by the stored
            // spelling.
            var typeNamesSet = new HashSet<string>(typeNamesWanted, StringComparer.OrdinalIgnoreCase);

            var results = new Dictionary<string, ulong>(StringComparer.OrdinalIgnoreCase);

            // An empty collection returns an empty map without touching the database.
            if (typeNamesWanted.Count < 1)
            {
                return results;
            }

            ScopedCommand.Process(connection, cmd =>
                                              {
                                                  var sql = "select o_objtypename, o_objtypeid from rev_object_types";

                                                  cmd.CommandText = sql;
                                                  using (var reader = cmd.ExecuteReader())
                                                  {
                                                      while (reader.Read())
                                                      {
                                                          var typeName = reader.GetString(0);
                                                          if (typeNamesSet.Contains(typeName))
                                                          {
                                                              results[typeName] = (ulong) reader.GetDecimal(1);
                                                          }
                                                      }
                                                  }
                                              });

            // Shortcut for when every wanted name was found. If the wanted list holds duplicates,
            // the counts differ even then, and the filter below finds nothing left to make.
            if (results.Count == typeNamesWanted.Count)
            {
                return results;
            }
            // Example: wanted is ["Doc", "Folder"] and the table holds only "doc". Results then
            // has "doc", so the count of 1 differs from 2, and needToMake is ["Folder"] because
            // ContainsKey ignores case.
            var needToMake = typeNamesWanted.Where(t => !results.ContainsKey(t)).ToList();
            foreach (var typeName in needToMake)
            {
                results[typeName] = MakeOjectTypeRecord(connection, typeName);
            }


            return results;
        }
    }
}
