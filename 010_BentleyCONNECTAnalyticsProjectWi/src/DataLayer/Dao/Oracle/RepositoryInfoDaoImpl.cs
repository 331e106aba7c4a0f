using System;
using System.Data;
using System.Data.Common;

using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.Oracle
{
    /// <summary>
    /// Repository info based on Oracle implementation
    /// </summary>
    internal class RepositoryInfoDaoImpl : IRepositoryInfoDao
    {
        private static readonly Guid s_repositoryGuidParamId = new Guid("{cf26779c-4587-4717-a8d6-365dfb27956f}");
        private static readonly Guid s_lastUploaderGuidParamId = new Guid("{0604a5d0-7420-4123-a7dc-949dcdbfa25c}");

        #region IRepositoryInfoDao Members

        /// <summary>
        /// Gets the repository info
        /// </summary>
        /// <param name="connection">Enclosing conenction.</param>
        /// <returns><see cref="RepositoryInfo"/>.</returns>
        public RepositoryInfo GetRepositoryInfo(IScopedConnection connection)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                // make a new GUID before making the command so it isn't hidden later (AND1000158-1)
                Guid newRepositoryId = Guid.NewGuid();

                // AND1000178-1 AND1001493-2 and others since-- avoid forcing sequence to reload
                //  with a SELECT attempt on every single command.
                cmd.CommandText = (
                    "\r\n                            BEGIN" +
                    "\r\n                            INSERT INTO rev_repository_info (o_rowid, o_paramguid, o_paramvalue)" +
                    "\r\n                                (select rev_object_id_seq.NEXTVAL, :paramguid, :paramvalue FROM DUAL" +
                    "\r\n                                    WHERE NOT EXISTS (SELECT NULL FROM rev_repository_info WHERE o_paramguid = :paramguid)" +
                    "\r\n                                );" +
                    "\r\n                            SELECT o_paramvalue, rev_record_package.get_next_rev(), SYS_EXTRACT_UTC(SYSTIMESTAMP), SYSTIMESTAMP" +
                    "\r\n                            INTO :paramvalue, :curr_rev, :curr_time_utc, :curr_time" +
                    "\r\n                            FROM rev_repository_info WHERE o_paramguid = :paramguid;" +
                    "\r\n                            END;").Replace("\r", "");
                DbParameter _param1 = cmd.CreateParameter();
                _param1.ParameterName = ":paramguid";
                _param1.DbType = DbType.Binary;
                _param1.Size = 16;
                _param1.Direction = ParameterDirection.Input;    // Input here because this one is read-only.
                _param1.Value = s_repositoryGuidParamId.ToByteArray();
                cmd.Parameters.Add(_param1);

                DbParameter _param2 = cmd.CreateParameter();
                _param2.ParameterName = ":paramvalue";
                _param2.DbType = DbType.Binary;
                _param2.Size = 16;
                _param2.Direction = ParameterDirection.InputOutput;  // new value to be filled in if needed.
                _param2.Value = newRepositoryId.ToByteArray();
                cmd.Parameters.Add(_param2);

                DbParameter _param3 = cmd.CreateParameter();
                _param3.ParameterName = ":curr_rev";
                _param3.DbType = DbType.Decimal;
                _param3.Direction = ParameterDirection.Output;
                cmd.Parameters.Add(_param3);

                DbParameter _param4 = cmd.CreateParameter();
                _param4.ParameterName = ":curr_time";
                _param4.DbType = DbType.DateTime;
                _param4.Direction = ParameterDirection.Output;
                cmd.Parameters.Add(_param4);

                DbParameter _param5 = cmd.CreateParameter();
                _param5.ParameterName = ":curr_time_utc";
                _param5.DbType = DbType.DateTime;
                _param5.Direction = ParameterDirection.Output;
                cmd.Parameters.Add(_param5);

                cmd.ExecuteNonQuery();

                Guid repositoryGuid = new Guid((Byte[])_param2.Value);
                UInt64 currRev = (UInt64)(Decimal)_param3.Value;
                DateTime currTime = (DateTime)_param4.Value;
                UtcDateTime currTimeUtc = new UtcDateTime(new DateTime(((DateTime)_param5.Value).Ticks, DateTimeKind.Utc));

                /* Get Local Time zone for Utc Time stamp */

                // get local time zone.
                TimeZoneInfo localTimeZone = TimeZoneInfo.Local; 

                // get utc time of db server time.
                DateTime utcConvertedTime = currTime.ToUniversalTime(); 
                
                // get time difference between timestamps.
                double diffOfDateTime = (utcConvertedTime - currTimeUtc.Value).TotalMinutes; 
                
                // get time shift if any, in 30 minute units.
                int timeShiftIn30Minute = (int)Math.Round(diffOfDateTime / 30) * 30; 
               
                // set database's timezone to calculated custom timezone.
                if (timeShiftIn30Minute != 0) 
                    localTimeZone = TimeZoneInfo.CreateCustomTimeZone("DbTime", 
                                                            TimeZoneInfo.Local.BaseUtcOffset + TimeSpan.FromMinutes(timeShiftIn30Minute), 
                                                            "DbTime", "DbTime", "DbTime", TimeZoneInfo.Local.GetAdjustmentRules());
               
                return new RepositoryInfo(repositoryGuid, currTimeUtc, currRev, localTimeZone);
            });
        }

        /// <summary>
        /// Gets the name of the application that last uploaded to the repository.
        /// </summary>
        /// <param name="connection">Open SqlConnection</param>
        /// <returns>The uploader description</returns>
        public String GetLastUploader(IScopedConnection connection)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = "SELECT o_paramvalue FROM rev_repository_info WHERE o_paramguid = :paramguid";
                DbParameter _paramGuid = cmd.CreateParameter();
                _paramGuid.ParameterName = ":paramguid";
                _paramGuid.DbType = System.Data.DbType.Binary;
                _paramGuid.Size = 16;
                _paramGuid.Direction = System.Data.ParameterDirection.Input;
                _paramGuid.Value = s_lastUploaderGuidParamId.ToByteArray();
                cmd.Parameters.Add(_paramGuid);

                using (var rdr = cmd.ExecuteReader())
                {
                    if (rdr.Read() && !rdr.IsDBNull(0))
                        return rdr.GetString(0);
                    return null;
                }
            });
        }

        /// <summary>
        /// Sets the name of the application that last uploaded to the repository.
        /// </summary>
        /// <param name="connection">Open SqlConnection</param>
        /// <param name="uploader">The uploader description</param>
        public void SetLastUploader(IScopedConnection connection, String uploader)
        {
            ScopedCommand.Process(connection, cmd =>
            {
                // parameter common to all commands
                DbParameter _paramGuid = cmd.CreateParameter();
                _paramGuid.ParameterName = ":paramguid";
                _paramGuid.DbType = System.Data.DbType.Binary;
                _paramGuid.Size = 16;
                _paramGuid.Direction = System.Data.ParameterDirection.Input;
                _paramGuid.Value = s_lastUploaderGuidParamId.ToByteArray();
                cmd.Parameters.Add(_paramGuid);

                if (uploader != null)
                {
                    cmd.CommandText =
                        "\r\n                    MERGE INTO rev_repository_info target " +
                        "\r\n                    USING (SELECT :paramguid o_paramguid, :paramvalue o_paramvalue FROM DUAL) source" +
                        "\r\n                    ON (target.o_paramguid = source.o_paramguid)" +
                        "\r\n                    WHEN MATCHED THEN " +
                        "\r\n                        UPDATE SET target.o_paramvalue = source.o_paramvalue" +
                        "\r\n                    WHEN NOT MATCHED THEN " +
                        "\r\n                        INSERT ( o_rowid, o_paramguid, o_paramvalue ) " +
                        "\r\n                        VALUES ( rev_object_id_seq.NEXTVAL, source.o_paramguid, source.o_paramvalue)" +
                        "\r\n                    ";

                    DbParameter _paramValue = cmd.CreateParameter();
                    _paramValue.ParameterName = ":paramvalue";
                    _paramValue.DbType = System.Data.DbType.String;
                    _paramValue.Direction = System.Data.ParameterDirection.Input;
                    _paramValue.Value = uploader;
                    cmd.Parameters.Add(_paramValue);
                }
                else
                {
                    cmd.CommandText = "DELETE FROM rev_repository_info WHERE o_paramguid =  :paramguid";
                }
                cmd.ExecuteNonQuery();
            });
        }

        /// <summary>
        /// Ensures that a single repository space entry exists for the source space ID. It is not guaranteed to be active after call
        /// </summary>
        /// <param name="connection">Enclosing connection.</param>
        /// <param name="sourceId"><see cref="Guid"/> of the source space.</param>
        /// <param name="name">Name of repository space (currrently only project name is allowed)</param>
        [ConnectionLogScope(IgnoreExitPoints = true)]
        public void EnsureSourceRepositoryEntry(IScopedConnection connection, Guid sourceId, string name)
        {
            throw new NotSupportedException();
        }
        #endregion
    }
}
