/*
 * Reads subscription and data-source settings through Oracle-specific SQL, using a stored
 * procedure and direct queries on the dms_gcfg table. Each query runs inside ScopedCommand.Process
 * on the caller's scoped connection. GetSubscriptionsForMaintenance sends fixed age and batch
 * limits to a package procedure and passes the command to the inherited ExecuteOutParamSelect.
 * GetDatasourceGuid first reads a stored GUID. If no row exists, it creates one in a second
 * command, so later calls read back the same value.
 */
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.Oracle
{
    class DmsSubscriptionDaoImpl : SubscriptionDaoImpl
    {
        /// <summary>
        /// Sent to the procedure as maxRows, limiting how many subscriptions one maintenance call
        /// returns.
        /// </summary>
        private const Int32 MaintenanceBatch = 100;
        /// <summary>
        /// Sent to the procedure as maxAge; the procedure decides what unit this number is in.
        /// </summary>
        private const Int32 MaintenanceSpan = 10;

        public override List<RootSubscriptionEntry> GetSubscriptionsForMaintenance(IScopedConnection connection)
        {
            // Both limits are bound as input parameters by name before the procedure is run.
            return ScopedCommand.Process(connection, (cmd) =>
            {
                cmd.CommandText = "rev_record_package.get_subscriptions_for_mnt";
                cmd.CommandType = CommandType.StoredProcedure;

                var param = cmd.CreateParameter();
                param.ParameterName = "maxAge";
                param.Direction = ParameterDirection.Input;
                param.Value = (Decimal)MaintenanceSpan;
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "maxRows";
                param.Direction = ParameterDirection.Input;
                param.Value = (Decimal)MaintenanceBatch;
                cmd.Parameters.Add(param);

                return ExecuteOutParamSelect(cmd);
            });
        }

        public override Guid GetDatasourceGuid(IScopedConnection connection)
        {
            var dsGuid = ScopedCommand.Process(connection, (cmd) =>
            {
                cmd.CommandText = @"select o_textval 
                                    from dms_gcfg 
                                    where o_compguid='4493b532-0cc3-45ee-be8c-1de7b9a7bad4' and o_paramno=128";

                // Only the first matching row is read. If no row matches, the lambda returns null,
                // which triggers the insert branch below.
                using (var reader = cmd.ExecuteReader())
                {
                    if (reader.Read())
                    {
                        // The stored text must parse as a GUID, otherwise the Guid constructor
                        // throws a FormatException.
                        return new Guid(reader.GetString(0));
                    }
                    else
                    {
                        return (Guid?)null;
                    }
                }
            });

            if (dsGuid.HasValue)
            {
                return dsGuid.Value;
            }
            else
            {
                // The select and the insert run as separate commands.
                var newId = Guid.NewGuid();
                ScopedCommand.Process(connection, (cmd) =>
                {
                    // The row is written with the same component key and parameter number the
                    // select filters on, so the next lookup finds it. o_intval is set to 0.
                    cmd.CommandText = @"insert into dms_gcfg (o_compguid, o_paramno, o_textval, o_intval)
                                    values (:p1, :p2, :p3, 0)";

                    var param = cmd.CreateParameter();
                    param.ParameterName = ":p1";
                    param.DbType = DbType.String;
                    param.Direction = ParameterDirection.Input;
                    param.Value = "4493b532-0cc3-45ee-be8c-1de7b9a7bad4";
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = ":p2";
                    param.DbType = DbType.Int32;
                    param.Direction = ParameterDirection.Input;
                    param.Value = 128;
                    cmd.Parameters.Add(param);

                    param = cmd.CreateParameter();
                    param.ParameterName = ":p3";
                    param.DbType = DbType.String;
                    param.Direction = ParameterDirection.Input;
                    // The GUID is stored as lowercase hyphenated 36-character text, a form the
                    // Guid constructor in the read path accepts.
                    param.Value = newId.ToString("D").ToLowerInvariant();
                    cmd.Parameters.Add(param);

                    cmd.ExecuteNonQuery();
                });
                return newId;
            }
        }

    }
}
