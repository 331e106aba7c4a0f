/*
 * Reads and writes settings for the whole repository in the SQL Server key/value table
 * rev_repository_info, and registers source repositories in rev_source_repos. Each method builds
 * parameterized commands inside the callback given to connection.Process and runs one command, or
 * two in EnsureSourceRepositoryEntry. GetRepositoryInfo creates the repository GUID on its first
 * call and returns it with the database's current @@DBTS counter and server clock. The last
 * uploader name is kept in the same table under a second fixed key, which SetLastUploader upserts
 * or deletes and GetLastUploader reads.
 */
using System.Data.Common;
using System.Diagnostics;
using System.Data;
using System;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.UploadClient;
using System.Linq;


namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.SqlServer
{
    class RepositoryInfoDaoImpl : IRepositoryInfoDao
    {
        /// <summary>
        /// Fixed key of the row holding the repository GUID; it shares rev_repository_info with the
        /// last-uploader row, so the two keys must stay distinct.
        /// </summary>
        private static readonly Guid s_repositoryGuidParamId = new Guid("{cf26779c-4587-4717-a8d6-365dfb27956f}");
        /// <summary>
        /// Fixed key of the row holding the last uploader name.
        /// </summary>
        private static readonly Guid s_lastUploaderGuidParamId = new Guid("{0604a5d0-7420-4123-a7dc-949dcdbfa25c}");

        public RepositoryInfo GetRepositoryInfo(IScopedConnection connection)
        {
            return connection.Process(cmd =>
            {
                // Candidate GUID that is stored only when no repository row exists yet; otherwise
                // the stored value replaces it through the output parameter.
                var newGuid = Guid.NewGuid();
                // The insert adds the row only when it is missing, and TABLOCKX makes concurrent
                // first calls wait, so only one GUID gets stored; the select then reads back the
                // GUID, @@DBTS as numeric(20,0) and the UTC and local server times, all in one
                // batch.
                cmd.CommandText = @"
                            insert into rev_repository_info ([o_paramguid], [o_paramvalue])
                                (select @paramguid, @paramvalue 
                                    where not exists (select null from rev_repository_info with (TABLOCKX) where o_paramguid = @paramguid)
                                );
                            select @paramvalue = [o_paramvalue], @curr_rev = convert(numeric(20,0),convert(bigint,@@DBTS)), @curr_time_utc = getutcdate(), @curr_time = getdate()
                                    from rev_repository_info where o_paramguid = @paramguid;";

                var p = cmd.CreateParameter();
                p.ParameterName = "@paramguid";
                p.DbType = DbType.Guid;
                p.Direction = ParameterDirection.Input;
                p.Value = s_repositoryGuidParamId;
                cmd.Parameters.Add(p);

                p = cmd.CreateParameter();
                p.ParameterName = "@paramvalue";
                p.DbType = DbType.Guid;
                // InputOutput because this parameter carries the candidate GUID in and the stored
                // GUID out.
                p.Direction = ParameterDirection.InputOutput;
                p.Value = newGuid;
                cmd.Parameters.Add(p);

                var p_curr_rev = cmd.CreateParameter();
                p_curr_rev.ParameterName = "@curr_rev";
                // Decimal matches the numeric(20,0) conversion in the SQL, which is wide enough
                // for the full unsigned range before the cast to ulong below.
                p_curr_rev.DbType = DbType.Decimal;
                p_curr_rev.Direction = ParameterDirection.Output;
                cmd.Parameters.Add(p_curr_rev);

                var p_curr_time = cmd.CreateParameter();
                p_curr_time.ParameterName = "@curr_time";
                p_curr_time.DbType = DbType.DateTime2;
                p_curr_time.Direction = ParameterDirection.Output;
                cmd.Parameters.Add(p_curr_time);

                var p_curr_time_utc = cmd.CreateParameter();
                p_curr_time_utc.ParameterName = "@curr_time_utc";
                p_curr_time_utc.DbType = DbType.DateTime2;
                p_curr_time_utc.Direction = ParameterDirection.Output;
                cmd.Parameters.Add(p_curr_time_utc);

                cmd.ExecuteNonQuery();

                // p now refers to @paramvalue, since it was reassigned after @paramguid was added.
                var guid = (Guid)(p.Value);
                var rev = (ulong)(decimal)(p_curr_rev.Value);
                var time = (DateTime)(p_curr_time.Value);
                // Rebuilt from ticks with DateTimeKind.Utc so the value is marked as UTC whatever
                // kind the provider returned.
                var timeUtc = new UtcDateTime(new DateTime(((DateTime)(p_curr_time_utc.Value)).Ticks, DateTimeKind.Utc));
                var localTime = TimeZoneInfo.Local;
                // Converts the server's local time using this machine's local zone, so it matches
                // timeUtc only when both machines share an offset.
                var timeFromUtc = time.ToUniversalTime();
                // Offset mismatch in minutes, rounded to whole half hours to absorb the moment
                // between the two server reads; e.g. client at UTC+1, server at UTC+2: server
                // local 14:00 becomes 13:00 UTC here while server UTC is 12:00, so 60/30 = 2,
                // giving 60.
                var halfHourOffsetDiffs = (int)Math.Round((timeFromUtc - timeUtc.Value).TotalMinutes / 30.0, 0) * 30;
                if (halfHourOffsetDiffs != 0)
                {
                    // Builds a zone from the local base offset plus the mismatch (UTC+1 plus 60
                    // minutes gives UTC+2) and keeps this machine's adjustment rules for daylight
                    // saving.
                    localTime = TimeZoneInfo.CreateCustomTimeZone("DbTime", TimeZoneInfo.Local.BaseUtcOffset + TimeSpan.FromMinutes(halfHourOffsetDiffs), "DbTime", "DbTime", "DbTime", TimeZoneInfo.Local.GetAdjustmentRules());
                }
                return new RepositoryInfo(guid, timeUtc, rev, localTime);
            });
        }

        /// <summary>
        /// Adds a rev_source_repos row for sourceId when none exists and never changes the name of
        /// an existing row.
        /// </summary>
        public void EnsureSourceRepositoryEntry(IScopedConnection connection, Guid sourceId, string name)
        {
            // Plain existence check first, so the locked merge runs only when the row seems to be
            // missing.
            var exists = connection.Process(cmd =>
            {
                cmd.CommandText = "select null from [rev_source_repos] where [o_sourceguid] =  @sourceguid;";

                var p0 = cmd.CreateParameter();
                p0.ParameterName = "@sourceguid";
                p0.DbType = DbType.Guid;
                p0.Direction = ParameterDirection.Input;
                p0.Value = sourceId;
                cmd.Parameters.Add(p0);

                using (var reader = cmd.ExecuteReader())
                {
                    // True when at least one row matched.
                    return reader.Read();
                }
            });

            if (exists)
            {
                return;
            }

            connection.Process(cmd =>
            {
                // Another caller may have inserted the row since the check; the merge under
                // TABLOCKX inserts only when it is still missing, and having no 'when matched'
                // branch leaves an existing name as it is.
                cmd.CommandText = @"
                    merge rev_source_repos with (TABLOCKX) as target 
                    using (values (@sourceguid, @name)) 
                        as source ([o_sourceguid], [o_name]) 
                        on target.[o_sourceguid] = source.[o_sourceguid]
                    when not matched then 
                        insert ( [o_sourceguid], [o_name] ) 
                        values ( source.[o_sourceguid], source.[o_name] );";

                var p0 = cmd.CreateParameter();
                p0.ParameterName = "@sourceguid";
                p0.DbType = DbType.Guid;
                p0.Direction = ParameterDirection.Input;
                p0.Value = sourceId;
                cmd.Parameters.Add(p0);

                p0 = cmd.CreateParameter();
                p0.ParameterName = "@name";
                p0.DbType = DbType.String;
                p0.Direction = ParameterDirection.Input;
                p0.Value = name;
                cmd.Parameters.Add(p0);

                cmd.ExecuteNonQuery();
            });
        }

        /// <summary>
        /// Returns null when the last-uploader row is absent or its value is NULL.
        /// </summary>
        public string GetLastUploader(IScopedConnection connection)
        {
            return connection.Process(cmd =>
            {
                cmd.CommandText = "select o_paramvalue from rev_repository_info where o_paramguid = @paramguid;";

                var p0 = cmd.CreateParameter();
                p0.ParameterName = "@paramguid";
                p0.DbType = DbType.Guid;
                p0.Direction = ParameterDirection.Input;
                p0.Value = s_lastUploaderGuidParamId;
                cmd.Parameters.Add(p0);

                using (var reader = cmd.ExecuteReader())
                {
                    if (reader.Read() && !reader.IsDBNull(0))
                    {
                        return reader.GetString(0);
                    }
                }
                return null;
            });
        }

        /// <summary>
        /// A null uploader deletes the row, so a later GetLastUploader returns null; any other
        /// value inserts the row or overwrites it.
        /// </summary>
        public void SetLastUploader(IScopedConnection connection, string uploader)
        {
            connection.Process(cmd =>
            {
                // @paramguid is added before the command text is chosen because both the merge and
                // the delete use it.
                var p0 = cmd.CreateParameter();
                p0.ParameterName = "@paramguid";
                p0.DbType = DbType.Guid;
                p0.Direction = ParameterDirection.Input;
                p0.Value = s_lastUploaderGuidParamId;
                cmd.Parameters.Add(p0);

                if (uploader != null)
                {
                    // updlock holds an update lock while the merge looks for the key, so two
                    // concurrent calls do not both take the insert branch.
                    cmd.CommandText = @"
                    merge rev_repository_info with (updlock) as target 
                    using (values(@paramguid, @paramvalue))
                    as source (o_paramguid, o_paramvalue)
                    on target.o_paramguid = source.o_paramguid
                    when matched then 
                        update set target.o_paramvalue = source.o_paramvalue
                    when not matched then 
                        insert ( o_paramguid, o_paramvalue ) 
                        values ( source.o_paramguid, source.o_paramvalue);
                    ";

                    p0 = cmd.CreateParameter();
                    p0.ParameterName = "@paramvalue";
                    p0.DbType = DbType.String;
                    p0.Direction = ParameterDirection.Input;
                    p0.Value = uploader;
                    cmd.Parameters.Add(p0);
                }
                else
                {
                    cmd.CommandText = @"delete from rev_repository_info where o_paramguid = @paramguid;";
                }

                cmd.ExecuteNonQuery();
            });
        }
    }
}
