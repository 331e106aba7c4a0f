/*
 * Fetches a page of row identifiers from a table through its <name>_rev_snap_proc stored
 * procedure. The procedure receives one @id parameter per inventory id column plus a page size.
 * Every returned column is passed by name to a fresh id calculator, and its row identifiers become
 * one ObjectInventoryItem per row.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.SqlServer
{
    class SnapshotDaoImpl : ISnapshotDao
    {
        public IList<ObjectInventoryItem> CreateRowSnapshots(IScopedConnection connection, HookedTable table, string objectType, uint maxRows, Guid uniqueContext, IList<object> ids)
        {
            var results = connection.Process((DbCommand cmd) =>
            {
                cmd.CommandText = string.Format("{0}_rev_snap_proc", table.Name);
                cmd.CommandType = System.Data.CommandType.StoredProcedure;

                // Parameters @id0, @id1 and so on follow the IdColsForInventory order, so a
                // non-null ids list needs at least that many items. A null list sends DBNull for
                // every id parameter.
                for (int c=0; c < table.IdColsForInventory.Length; ++c)
                {
                    var param = cmd.CreateParameter();
                    param.ParameterName = string.Format("@id{0}", c);
                    if (ids == null)
                    {
                        param.Value = DBNull.Value;
                    }
                    else if (ids[c] is Guid)
                    {
                        // GUIDs go as lowercase 36-character hyphenated text, dates as DateTime2
                        // and everything else as decimal. Convert.ToDecimal throws for values it
                        // cannot convert.
                        param.Value = ((Guid)ids[c]).ToString("D").ToLowerInvariant();
                    }
                    else if (ids[c] is DateTime)
                    {
                        param.Value = (DateTime)ids[c];
                        param.DbType = System.Data.DbType.DateTime2;
                    }
                    else
                    {
                        param.DbType = System.Data.DbType.Decimal;
                        param.Value = Convert.ToDecimal(ids[c]);
                    }
                    cmd.Parameters.Add(param);
                }
                var paramSz = cmd.CreateParameter();
                paramSz.ParameterName = "@sz";
                paramSz.Direction = System.Data.ParameterDirection.Input;
                paramSz.Value = (decimal)maxRows;
                cmd.Parameters.Add(paramSz);

                var snapshots = new List<ObjectInventoryItem>();
                using (var reader = cmd.ExecuteReader())
                {
                    while (reader.Read())
                    {
                        // Each row gets a new calculator built from the table, so one row's values
                        // never feed the next. An empty result gives an empty list.
                        var idCalc = new CapturedObjectIdCalculator(table, objectType, uniqueContext, true);
                        for (int fieldIdx = 0; fieldIdx < reader.FieldCount; ++fieldIdx)
                        {
                            var fieldName = reader.GetName(fieldIdx);
                            var itemData = reader.GetValue(fieldIdx);
                            idCalc.OnColumnValue(fieldName, itemData);
                        }
                        var rec = new ObjectInventoryItem(idCalc.GetRowIdentifiers());
                        snapshots.Add(rec);
                    }
                }
                return snapshots;
            });
            return results;
        }
    }
}
