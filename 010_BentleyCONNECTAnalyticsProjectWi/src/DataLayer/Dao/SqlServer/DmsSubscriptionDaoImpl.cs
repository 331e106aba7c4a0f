/*
 * Supplies SQL Server versions of two subscription-store queries, each run over an
 * IScopedConnection through ScopedCommand.Process. One claims a batch of subscriber rows that are
 * due for a recheck, stamps them with the current UTC time and returns them. The other reads a
 * stored datasource GUID from dms_gcfg and, if there is none, creates one and saves it.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.SqlServer
{
    using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
    using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
    using System;
    using System.Collections.Generic;
    using System.Data;
    using System.Data.Common;
    using System.Linq;

    class DmsSubscriptionDaoImpl : SubscriptionDaoImpl
    {
        /// <summary>
        /// Upper bound on rows claimed per call, used as the top() count.
        /// </summary>
        const int MaintenanceBatch = 100;
        /// <summary>
        /// Minutes compared with datediff(minute, ...) &gt; 10, so a stamped row is due again only
        /// after more than ten minute boundaries.
        /// </summary>
        const int MaintenanceSpan = 10;

        public override List<RootSubscriptionEntry> GetSubscriptionsForMaintenance(IScopedConnection connection)
        {
            return ScopedCommand.Process(connection,
                cmd =>
                {
                    var outColumns = MakeOutColumnArray("inserted");
                    string outColumnsString = string.Join(",", outColumns);

                    // The updlock hint holds update locks on the selected rows while the same
                    // statement stamps them. Rows with a null or stale stamp are therefore claimed
                    // and returned in one step. The output clause returns the updated values
                    // through the inserted pseudo-table.
                    cmd.CommandText = string.Format(
                        @"
                            update rev_subscriber
                            set [o_rechecktimestamp] = getutcdate()
                            output {0}
                            where [o_subscrid] in
                                (select top({1}) rs.[o_subscrid]
                                from [rev_subscriber] rs WITH (updlock)
                                where rs.[o_rechecktimestamp] is null 
                                or datediff(minute, rs.[o_rechecktimestamp], getutcdate()) > {2});",
                        outColumnsString, MaintenanceBatch, MaintenanceSpan);

                    return ExecuteSelect(cmd);
                }
            );
        }
        
        public override Guid GetDatasourceGuid(IScopedConnection connection)
        {
            var datasourceGuid = ScopedCommand.Process(connection,
                cmd =>
                {
                    cmd.CommandText =
                        @"select o_textval 
                                    from dms_gcfg 
                                    where o_compguid='4493b532-0cc3-45ee-be8c-1de7b9a7bad4' and o_paramno=128";

                    using (var reader = cmd.ExecuteReader())
                    {
                        // Only the first row is read, and text that does not parse as a GUID makes
                        // the Guid constructor throw.
                        return reader.Read() ?
                                new Guid(reader.GetString(0)) :
                                new Guid?();
                    }
                });

            if (datasourceGuid.HasValue)
            {
                return datasourceGuid.Value;
            }

            // The new GUID is saved under the same component and parameter keys that the select
            // above reads, so later calls return it. Its o_intval is set to 0.
            var newId = Guid.NewGuid();
            ScopedCommand.Process(connection, cmd =>
                {
                    cmd.CommandText = @"insert into dms_gcfg (o_compguid, o_paramno, o_textval, o_intval)
                                    values (@p1, @p2, @p3, 0);";

                    DbParameter p;

                    p = cmd.CreateParameter();
                    p.ParameterName = "@p1";
                    p.DbType = DbType.String;
                    p.Direction = ParameterDirection.Input;
                    p.Value = "4493b532-0cc3-45ee-be8c-1de7b9a7bad4";
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@p2";
                    p.DbType = DbType.Int32;
                    p.Direction = ParameterDirection.Input;
                    p.Value = 128;
                    cmd.Parameters.Add(p);

                    p = cmd.CreateParameter();
                    p.ParameterName = "@p3";
                    p.DbType = DbType.String;
                    p.Direction = ParameterDirection.Input;
                    // Saved in lowercase "D" form, which the read path parses with new Guid.
                    p.Value = newId.ToString("D").ToLowerInvariant();
                    cmd.Parameters.Add(p);

                    cmd.ExecuteNonQuery();
                });
            return newId;

        }
    }
}
