/*
 * Finds the rev_project_space row for a project space GUID, inserting it first if it is absent,
 * and returns it as a ProjectSpaceRecordEntry holding the GUID and its update timestamp.
 * EnsureProjectSpaceRecord alternates a select with an insert-if-missing MERGE until the select
 * returns a row, so the result is always read from what is stored. Both statements write and match
 * GUIDs as lowercase "D"-format strings.
 */
using System;
using System.Data;
using System.Data.Common;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.Oracle
{
    internal class ProjectSpaceRecordDaoImpl : IProjectSpaceRecordDao
    {
        /// <summary>
        /// Builds the select list in the fixed order GUID, then timestamp;
        /// ReadProjectSpaceRecordEntry relies on that order when it reads ordinals 0 and 1. With
        /// alias "r" this gives "r.o_spaceguid" and "r.o_updatetimestamp"; with no alias the column
        /// names are bare.
        /// </summary>
        private string[] MakeOutColumnArray(string alias = null)
        {
            var columnPrefix = string.Format("{0}{1}", alias ?? "", alias != null ? "." : "");
            
            return new[] {
                string.Format("{0}o_spaceguid", columnPrefix),
                string.Format("{0}o_updatetimestamp", columnPrefix)
            };
        }

        /// <summary>
        /// Returns null when the GUID column is null. Otherwise it parses the text back into a
        /// Guid, which throws if the stored text is not a valid GUID.
        /// </summary>
        private ProjectSpaceRecordEntry ReadProjectSpaceRecordEntry(DbDataReader reader)
        {
            if (reader.IsDBNull(0))
            {
                return null;
            }

            var spaceId = new Guid(reader.GetString(0));
            var lastUpdateTimestamp = reader.GetUtcTime(1);
            var result = new ProjectSpaceRecordEntry(spaceId, lastUpdateTimestamp);

            return result;
        }

        public ProjectSpaceRecordEntry EnsureProjectSpaceRecord(IScopedConnection connection,
            Guid spaceId)
        {
            ProjectSpaceRecordEntry result;

            // Repeats until the select finds the row. A hit returns at once; a miss runs the MERGE
            // and loops to read the stored values back rather than building the entry in memory.
            while (true)
            {
                result = ScopedCommand.Process<ProjectSpaceRecordEntry>(connection, cmd =>
                                                           {
                                                               var outColumns = MakeOutColumnArray("r");

                                                               var sql =
                                                                   string.Format(
                                                                       "select {0} from rev_project_space r where r.o_spaceguid = :spaceguid",
                                                                       String.Join(",", outColumns));


                                                               cmd.CommandText = sql;
                                                               var spaceParam = cmd.CreateParameter();
                                                               spaceParam.ParameterName = ":spaceguid";
                                                               spaceParam.DbType = DbType.String;
                                                               spaceParam.Direction = ParameterDirection.Input;
                                                               // Lowercase "D" format, e.g.
                                                               // "0f8fa2c4-9e1b-4c7a-8d2e-3b5a6c7d8e9f". The MERGE
                                                               // formats the GUID the same way, so this select
                                                               // matches the inserted value.
                                                               spaceParam.Value =
                                                                   spaceId.ToString("D").ToLowerInvariant();
                                                               cmd.Parameters.Add(spaceParam);
                                                               using (var reader = cmd.ExecuteReader())
                                                               {
                                                                   if (!reader.Read())
                                                                   {
                                                                       return null;
                                                                   }

                                                                   return ReadProjectSpaceRecordEntry(reader);
                                                               }
                                                           });

                if (result != null)
                {
                    return result;
                }


                // The MERGE inserts only when it finds no row with this GUID, so a row created
                // meanwhile by another session is left as it is instead of being added again. A
                // new row is stamped with the database's current time in UTC.
                ScopedCommand.Process(connection, cmd =>
                                                  {
                                                      var insertCommand =
                                                          "\r\n                            MERGE INTO rev_project_space target \r\n                            USING (SELECT :spaceguid o_spaceguid FROM DUAL) source\r\n                                ON (target.o_spaceguid = source.o_spaceguid) \r\n                            WHEN NOT MATCHED THEN \r\n                                INSERT (o_spaceguid, o_updatetimestamp) \r\n                                VALUES (source.o_spaceguid, SYS_EXTRACT_UTC(SYSTIMESTAMP))";

                                                      cmd.CommandText = insertCommand;
                                                      var spaceParam = cmd.CreateParameter();
                                                      spaceParam.ParameterName = ":spaceguid";
                                                      spaceParam.DbType = DbType.String;
                                                      spaceParam.Direction = ParameterDirection.Input;
                                                      spaceParam.Value =
                                                          spaceId.ToString("D").ToLowerInvariant();
                                                      cmd.Parameters.Add(spaceParam);
                                                      cmd.ExecuteNonQuery();
                                                  });
            }
        }
    }
}
