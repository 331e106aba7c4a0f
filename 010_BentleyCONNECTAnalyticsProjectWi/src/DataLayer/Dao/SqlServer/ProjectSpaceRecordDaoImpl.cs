/*
 * Finds the rev_project_space row for a space GUID and creates that row when it is missing.
 * EnsureProjectSpaceRecord alternates a select and a locked merge-insert until the select returns
 * a row. ReadProjectSpaceRecordEntry then turns that row into an entry holding the GUID and its
 * UTC update time. The reader takes its ordinals from the column order that MakeOutColumnArray
 * produces.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.UploadClient;
using System;
using System.Data;
using System.Data.Common;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.SqlServer
{
    internal class ProjectSpaceRecordDaoImpl: IProjectSpaceRecordDao
    {
        /// <summary>
        /// Builds the select list, prefixed by the table alias when one is given: "r" gives
        /// r.[o_spaceguid] and r.[o_updatetimestamp], while null gives the bare bracketed names.
        /// The reader depends on the GUID coming first and the timestamp second.
        /// </summary>
        private String[] MakeOutColumnArray(String alias = null)
        {
            var prefix = $"{alias ?? ""}{(alias != null ? "." : "")}";
            var select = new String[]
            {
                $"{prefix}[o_spaceguid]",
                $"{prefix}[o_updatetimestamp]",
            };
            return select;
        }

        /// <summary>
        /// If no data (first column guid null) return null,
        /// else hydrate up and give it back
        /// </summary>
        private ProjectSpaceRecordEntry ReadProjectSpaceRecordEntry(DbDataReader reader)
        {
            // our first column tells us is this row empty or there is data
            if (reader.IsDBNull(0)) return null;

            // Ordinal 0 is o_spaceguid and ordinal 1 is o_updatetimestamp, matching the order in
            // MakeOutColumnArray.
            var spaceguid = reader.GetGuid(0);
            var date = RecordProcessingTypeExtensions.GetUtcTime(reader, 1);
            return new ProjectSpaceRecordEntry(spaceguid, date);
        }

        public ProjectSpaceRecordEntry EnsureProjectSpaceRecord(IScopedConnection connection, Guid spaceId)
        {
            ProjectSpaceRecordEntry data;
            // Runs select, then insert, then select again, so the returned entry always comes from
            // a read of the stored row, including its server-set timestamp.
            while (true)
            {
                data = connection.Process((DbCommand cmd) =>
                {
                    var array = MakeOutColumnArray("r");
                    var sql = $@"
                            select {string.Join(",", array)} from rev_project_space r
                            where r.[o_spaceguid] = @spaceguid;";

                    cmd.CommandText = sql;
                    DbParameter param;
                    param = cmd.CreateParameter();

                    param.ParameterName = "@spaceguid";
                    param.DbType = DbType.Guid;
                    param.Direction = ParameterDirection.Input;
                    param.Value = spaceId;
                    cmd.Parameters.Add(param);
                    using (var reader = cmd.ExecuteReader())
                    {
                        // No row for this GUID yields null, which sends the loop on to the insert
                        // step.
                        if (!reader.Read()) return null;
                        return this.ReadProjectSpaceRecordEntry(reader);
                    }
                });

                // if we got up, then, we outta here.
                if (data != null) return data;

                // else make sure there is place there
                connection.Process((DbCommand cmd) =>
                {
                    // The exclusive table lock keeps concurrent callers from both inserting the
                    // same GUID. The merge inserts only when no row matches, so running it after
                    // another caller has already inserted does nothing. The timestamp is set to
                    // the server's UTC time.
                    var template = @"
                            merge rev_project_space with (TABLOCKX) as target 
                            using (values (@spaceguid)) 
                                as source ([o_spaceguid]) 
                                on target.[o_spaceguid] = source.[o_spaceguid] 
                            when not matched then 
                                insert ([o_spaceguid], [o_updatetimestamp]) 
                                values (source.[o_spaceguid], getutcdate());";

                    cmd.CommandText = template;

                    DbParameter param;
                    param = cmd.CreateParameter();
                    param.ParameterName = "@spaceguid";
                    param.DbType = DbType.Guid;
                    param.Direction = ParameterDirection.Input;
                    param.Value = spaceId;
                    cmd.Parameters.Add(param);
                    cmd.ExecuteNonQuery();
                });
            }
        }
    }
}
