/*
 * Takes an inventory snapshot of a hooked table by calling its Oracle snapshot stored procedure
 * and turning each returned row into an ObjectInventoryItem. The procedure receives one positional
 * parameter, id0, id1, …, for each inventory id column, followed by a size parameter "sz" set to
 * maxRows. A cursor parameter added last carries the result set back. Every column of every row is
 * passed by name to a fresh CapturedObjectIdCalculator, which yields the row identifiers stored in
 * the item.
 */
using System;
using System.Collections.Generic;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.Oracle
{
    internal class SnapshotDaoImpl : ISnapshotDao
    {
        private readonly ISchemaWisdom m_schemaWisdom = SchemaWisdomFactory.GetWisdom(DatabaseType.Oracle);

        public IList<ObjectInventoryItem> CreateRowSnapshots(
            IScopedConnection connection,
            HookedTable table, string objectType,
            uint maxRows,
            Guid uniqueContext, IList<Object> ids)
        {
            var coll = ScopedCommand.Process(connection, cmd =>
                {
                    // Applied once before any parameters are added and once more after all the
                    // named inputs are in place.
                    m_schemaWisdom.FixParameterBinding(cmd);
                    
                    cmd.CommandText = m_schemaWisdom.GetSnapProcedureName(table.Name);
                    cmd.CommandType = System.Data.CommandType.StoredProcedure;

                    // When ids is null, every id parameter is bound to DBNull; otherwise ids must
                    // have at least as many entries as IdColsForInventory, or the indexer throws.
                    for (int n = 0; n < table.IdColsForInventory.Length; n++)
                    {
                        var parm = cmd.CreateParameter();
                        parm.ParameterName = string.Format("id{0}", n);
                        if (ids == null) parm.Value = DBNull.Value;
                        else if (ids[n] is Guid)
                            parm.Value = ((Guid) (ids[n])).ToString("D").ToLowerInvariant();
                        else if (ids[n] is DateTime)
                        {
                            parm.Value = (DateTime) ids[n];
                            parm.DbType = System.Data.DbType.DateTime;
                        }
                        else
                        {
                            parm.DbType = System.Data.DbType.Decimal;
                            // Any value that is neither a Guid nor a DateTime goes through
                            // Convert.ToDecimal, which throws for values that cannot be converted.
                            parm.Value = Convert.ToDecimal(ids[n]);
                        }

                        cmd.Parameters.Add(parm);
                    }

                    var parmSz = cmd.CreateParameter();
                    parmSz.ParameterName = "sz";
                    parmSz.Direction = System.Data.ParameterDirection.Input;
                    parmSz.Value = (decimal) maxRows;
                    cmd.Parameters.Add(parmSz);

                    m_schemaWisdom.FixParameterBinding(cmd);

                    // The cursor parameter comes after "sz", so it is the last parameter bound.
                    m_schemaWisdom.AddCursorParam(cmd);

                    var collection = new List<ObjectInventoryItem>();

                    using (var reader = cmd.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            // Unlike revision capture, which passes false, this calculator is
                            // created with true, and a new one is made for each row.
                            var idHash = new CapturedObjectIdCalculator(table, objectType, uniqueContext, true);

                            for (int n = 0; n < reader.FieldCount; n++)
                            {
                                string nm = reader.GetName(n);
                                // All columns are fed by name, and the calculator decides which
                                // ones contribute to the identifiers.
                                idHash.OnColumnValue(nm, reader.GetValue(n));
                            }
                            var recordContainer = new ObjectInventoryItem(idHash.GetRowIdentifiers());

                            collection.Add(recordContainer);
                        }
                    }
                    return collection;
                });

            return coll;
        }
    }
}
