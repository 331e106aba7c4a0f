/*
 * Maps rows of the rev_subscriber table to RootSubscriptionEntry objects and moves subscriptions
 * through their enabled, ready and active flags using SQL Server statements. Every query, whether
 * a plain select or an update/merge with an OUTPUT clause, returns the same ordered column list
 * built by MakeOutColumnArray. Rows are turned into entries by ReadSubscriptionEntry, which reads
 * by position, so the column order and the reader must stay in step. Each statement runs inside
 * ScopedCommand.Process on the caller's IScopedConnection, and most methods return the row as it
 * stands after the change, or null when no row qualified.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Text;
using Bentley.CONNECT.Analytics.UploadClient;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.SqlServer
{
    /// <summary>
    /// Base data-access class for subscriptions; subclasses supply the two abstract lookups while
    /// the shared SQL lives here.
    /// </summary>
    internal abstract class SubscriptionDaoImpl : ISubscriptionDao
    {


        /// <summary>
        /// Left to subclasses; this class does not use it.
        /// </summary>
        public abstract List<RootSubscriptionEntry> GetSubscriptionsForMaintenance(IScopedConnection connection);


        /// <summary>
        /// Left to subclasses; this class does not use it.
        /// </summary>
        public abstract Guid GetDatasourceGuid(
                        IScopedConnection connection);


        /// <summary>
        /// Builds the 11 output column expressions in the fixed order that ReadSubscriptionEntry
        /// reads by index. An alias qualifies each column, for example "inserted" for OUTPUT
        /// clauses or "rs" for a table alias.
        /// </summary>
        public string[] MakeOutColumnArray(
                                                        string alias = null)
        {
            // With alias "inserted" this yields "inserted.", so the first column becomes
            // "inserted.[o_subscrid]". With a null alias it yields an empty prefix and bare column
            // names.
            var a = String.Format("{0}{1}", alias ?? "", alias != null ? "." : "");
            // Index 8 is wrapped in two converts and re-aliased as o_revseqno, so the reader can
            // fetch it with GetDecimal. A numeric(20,0) value can carry any ulong value.
            var columns = new[]
            {
                String.Format("{0}[o_subscrid]", a),
                String.Format("{0}[o_rootobjguid]", a),
                String.Format("{0}[o_name]", a),
                String.Format("{0}[o_subscrguid]", a),
                String.Format("{0}[o_isenabled]", a),
                String.Format("{0}[o_isready]", a),
                String.Format("{0}[o_isactive]", a),
                String.Format("{0}[o_ispublished]", a),
                String.Format("convert(numeric(20,0),convert(bigint,{0}[o_revseqno])) o_revseqno", a),
                String.Format("{0}[o_starttimestamp]", a),
                String.Format("{0}[o_updatetimestamp]", a)
            };
            return columns;
        }


        public string MakeOutColumnList(
                                                        string alias = null)
        {
            // Comma-joins the same columns for direct use after select or output.
            return String.Join(",", MakeOutColumnArray(alias));
        }


        /// <summary>
        /// Turns the current reader row into an entry, or returns null when the first column
        /// (o_subscrid) is NULL. ExecuteSelect and EnsureSubscription treat that null as a
        /// DataException.
        /// </summary>
        public RootSubscriptionEntry ReadSubscriptionEntry(
                                                            DbDataReader reader)
        {
            if (reader.IsDBNull(0))
            {
                return null;
            }
            // The id arrives as a decimal and is narrowed to ulong. The parameters built elsewhere
            // pass ids back as Decimal for the same column.
            var uid = (ulong) reader.GetDecimal(0);
            // Reads are purely positional. Index 1 is o_rootobjguid, 2 is o_name and 3 is
            // o_subscrguid in MakeOutColumnArray's order, and any reordering there must be
            // mirrored here.
            var subscrGuid = reader.GetGuid(1);
            var name = reader.GetString(2);
            var project = reader.GetGuid(3);
            // A flag counts as true only when it is "Y" in any letter case; "N" or any other text
            // gives false. GetString would throw on a NULL flag.
            var isEnabled = String.Equals(reader.GetString(4), "Y", StringComparison.InvariantCultureIgnoreCase);
            var isReady = String.Equals(reader.GetString(5), "Y", StringComparison.InvariantCultureIgnoreCase);
            var isActive = String.Equals(reader.GetString(6), "Y", StringComparison.InvariantCultureIgnoreCase);
            var isPublished = String.Equals(reader.GetString(7), "Y", StringComparison.InvariantCultureIgnoreCase);

            // Index 8 is the converted numeric(20,0) o_revseqno, hence GetDecimal.
            var revSeqNo = (ulong) reader.GetDecimal(8);
            // May be DbNull
            var startTimestamp = reader.IsDBNull(9) ? new UtcDateTime? () : reader.GetUtcTime(9);
            // Unlike the start timestamp, the update timestamp is read without a NULL check. Every
            // write path in this class sets it with getutcdate().
            var updateTimestamp = reader.GetUtcTime(10);
            // The constructor gets column 3's value in its second argument and column 1's value in
            // its fourth, following the local variables rather than the column order.
            var entry = new RootSubscriptionEntry(uid, project, name, subscrGuid, isEnabled, isReady, isActive,
                                                  isPublished, revSeqNo, updateTimestamp, startTimestamp);
            return entry;
        }


        /// <summary>
        /// Looks up one subscription by its subscriber guid and returns null when none exists.
        /// </summary>
        public RootSubscriptionEntry FindSubscription(
                                                        IScopedConnection connection, Guid subscriber)
        {
            var query =
                ScopedCommand.Process(
                                      connection,
                                      cmd =>
                                          {
                                              cmd.CommandText =
                                                  String.Format("select {0} from rev_subscriber where [o_subscrguid] = @subscrguid",
                                                                MakeOutColumnList());
                                              
                                              var pSubscrGuid = cmd.CreateParameter();
                                              pSubscrGuid.ParameterName = "@subscrguid";
                                              pSubscrGuid.DbType = DbType.Guid;
                                              pSubscrGuid.Direction = ParameterDirection.Input;
                                              pSubscrGuid.Value = subscriber;
                                              cmd.Parameters.Add(pSubscrGuid);
                                              return ExecuteSelect(cmd);

                                          }
                        );
            // SingleOrDefault throws if more than one row shares the guid, so the lookup relies on
            // o_subscrguid being unique in practice.
            return query.SingleOrDefault();
        }


        /// <summary>
        /// Returns every row of rev_subscriber with no filter, or an empty list when the table is
        /// empty.
        /// </summary>
        public List<RootSubscriptionEntry> GetRootSubscribers(
                                                            IScopedConnection connection)
        {
            var query =
                ScopedCommand.Process(
                                      connection,
                                      cmd =>
                                          {
                                              cmd.CommandText =
                                                  String.Format("select {0} from rev_subscriber",
                                                                MakeOutColumnList());
                                              return ExecuteSelect(cmd);

                                          }
                        );
            return query;
        }


        /// <summary>
        /// Same as GetRootSubscribers but keeps only rows whose o_ispublished is 'Y'.
        /// </summary>
        public List<RootSubscriptionEntry> GetPublishedSubscribers(
                                                            IScopedConnection connection)
        {
            var query =
                ScopedCommand.Process(
                                      connection,
                                      cmd =>
                                          {
                                              cmd.CommandText =
                                                  String.Format("select {0} from rev_subscriber where [o_ispublished]='Y'",
                                                                MakeOutColumnList());
                                              return ExecuteSelect(cmd);

                                          }
                        );
            return query;
        }


        /// <summary>
        /// Convenience overload that discards the gotEnabled result.
        /// </summary>
        public RootSubscriptionEntry EnsureEnabledSubscription(
                                                        IScopedConnection connection, Guid subscriber,
                                                        string subscriberName, Guid rootObjectGuid)
        {
            bool gotEnabled;
            return EnsureEnabledSubscription(connection, subscriber, subscriberName, rootObjectGuid, out gotEnabled);
        }


        /// <summary>
        /// Inserts a not-enabled, published row only if none exists for the subscriber. With
        /// updateExisting false, an existing row is left untouched and the null result is ignored
        /// here. The name is stored as an empty string.
        /// </summary>
        public void EnsureCandidateSubscription(
                                                        IScopedConnection connection, Guid subscriber,
                                                        Guid rootObjectGuid)
        {
            bool gotEnabled;
            EnsureSubscription(connection, subscriber, "", rootObjectGuid, false, true, false, out gotEnabled);
        }


        /// <summary>
        /// Inserts or updates so the row ends enabled and published. gotEnabled reports whether the
        /// row was not already enabled.
        /// </summary>
        public RootSubscriptionEntry EnsureEnabledSubscription(
                                                        IScopedConnection connection, Guid subscriber,
                                                        string subscriberName, Guid rootObjectGuid,
                                                        out bool gotEnabled)
        {
            return EnsureSubscription(connection, subscriber, subscriberName, rootObjectGuid, true, true, true,
                                      out gotEnabled);
        }


        /// <summary>
        /// Like EnsureEnabledSubscription but writes o_ispublished as 'N', both for a new row and
        /// when updating an existing one.
        /// </summary>
        public RootSubscriptionEntry EnsureUnpublishedSubscription(
                                                        IScopedConnection connection, Guid subscriber,
                                                        string subscriberName, Guid rootObjectGuid,
                                                        out bool gotEnabled)
        {
            return EnsureSubscription(connection, subscriber, subscriberName, rootObjectGuid, true, false, true,
                                      out gotEnabled);
        }


        /// <summary>
        /// Promotes every enabled, not-yet-ready row to ready in one statement. Rows already ready
        /// or not enabled are skipped.
        /// </summary>
        public List<RootSubscriptionEntry> SetRootSubscriptionsReady(
                                                        IScopedConnection connection)
        {
            var entries =
                ScopedCommand.Process(
                                      connection,
                                      cmd =>
                                          {
                                              // OUTPUT inserted.* returns the post-update values,
                                              // so the list holds exactly the rows this call made
                                              // ready and is empty when none qualified.
                                              var sql = String.Format(@"
                            update rev_subscriber 
                                    set [o_isready] = N'Y', [o_updatetimestamp] = getutcdate()
                                    output {0}
                                    where [o_isenabled] = N'Y' and [o_isready] <> N'Y';", MakeOutColumnList("inserted"));
                                              cmd.CommandText = sql;
                                              return ExecuteSelect(cmd);

                                          }
                        );
            return entries;
        }


        /// <summary>
        /// Marks one ready subscription active and stamps its start time. It returns null when the
        /// id is unknown, the row is not ready, or it is already active, because the WHERE clause
        /// then matches nothing.
        /// </summary>
        public RootSubscriptionEntry ActivateSubscription(
                                                        IScopedConnection connection, UInt64 rowId)
        {
            var entry =
                ScopedCommand.Process(
                                      connection,
                                      cmd =>
                                          {
                                              cmd.CommandText = String.Format(@"
                            update rev_subscriber 
                                    set [o_isactive] = N'Y', [o_starttimestamp] = getutcdate(), [o_updatetimestamp] = getutcdate()
                                    output {0}
                                    where [o_isactive] <> N'Y' and [o_isready] = N'Y' and [o_subscrid] = @subscrid;", MakeOutColumnList
                                                                  ("inserted"));
                                              // No DbType is set; the provider infers it from the
                                              // Decimal value, which matches how ids are read
                                              // back.
                                              var pRowid = cmd.CreateParameter();
                                              pRowid.ParameterName = "@subscrid";
                                              pRowid.Direction = ParameterDirection.Input;
                                              pRowid.Value = new Decimal(rowId);
                                              cmd.Parameters.Add(pRowid);
                                              var entries0 = ExecuteSelect(cmd);
                                              // The filter on the key yields at most one row;
                                              // SingleOrDefault turns zero rows into null.
                                              var entry0 = entries0.SingleOrDefault();
                                              return
                                                  entry0;

                                          }
                        );
            return entry;
        }


        /// <summary>
        /// Activates without requiring the ready flag: it sets ready and active together. The only
        /// guard is that the row is not already active, so a second call returns null.
        /// </summary>
        public RootSubscriptionEntry ActivateSubscriptionSynchronously(
                                                        IScopedConnection connection, UInt64 rowId)
        {
            var entry =
                ScopedCommand.Process(
                                      connection,
                                      cmd =>
                                          {
                                              cmd.CommandText = String.Format(@"
                            update rev_subscriber 
                                    set [o_isactive] = N'Y', [o_isready] = N'Y', [o_starttimestamp] = getutcdate(), [o_updatetimestamp] = getutcdate()
                                    output {0}
                                    where [o_isactive] <> N'Y' and [o_subscrid] = @subscrid;", MakeOutColumnList
                                                                  ("inserted"));
                                              var pRowid = cmd.CreateParameter();
                                              pRowid.ParameterName = "@subscrid";
                                              pRowid.Direction = ParameterDirection.Input;
                                              pRowid.Value = new Decimal(rowId);
                                              cmd.Parameters.Add(pRowid);
                                              var entries0 = ExecuteSelect(cmd);
                                              var entry0 = entries0.SingleOrDefault();
                                              return
                                                  entry0;

                                          }
                        );
            return entry;
        }


        /// <summary>
        /// Flips o_isenabled from 'N' to 'Y'. It returns null if the row is missing or its flag is
        /// anything other than 'N', including already 'Y'.
        /// </summary>
        public RootSubscriptionEntry EnableSubscription(
                                                        IScopedConnection connection, UInt64 rowId)
        {
            var entry =
                ScopedCommand.Process(
                                      connection,
                                      cmd =>
                                          {
                                              cmd.CommandText = String.Format(@"
                            update rev_subscriber 
                                    set [o_isenabled] = N'Y', [o_updatetimestamp] = getutcdate()
                                    output {0}
                                    where [o_isenabled] = N'N' and [o_subscrid] = @subscrid;", MakeOutColumnList("inserted"));
                                              var pRowid = cmd.CreateParameter();
                                              pRowid.ParameterName = "@subscrid";
                                              pRowid.Direction = ParameterDirection.Input;
                                              pRowid.Value = new Decimal(rowId);
                                              cmd.Parameters.Add(pRowid);
                                              var entries0 = ExecuteSelect(cmd);
                                              var entry0 = entries0.SingleOrDefault();
                                              return
                                                  entry0;

                                          }
                        );
            return entry;
        }


        /// <summary>
        /// Unlike the other overload, this updates unconditionally: it sets enabled and overwrites
        /// o_name with externalId even if the row was already enabled. It returns null only when no
        /// row has that id.
        /// </summary>
        public RootSubscriptionEntry EnableSubscription(
                                                        IScopedConnection connection, UInt64 rowId,
                                                        String externalId)
        {
            var entry =
                ScopedCommand.Process(
                                      connection,
                                      cmd =>
                                          {
                                              cmd.CommandText = String.Format(@"
                            update rev_subscriber 
                                    set [o_isenabled] = N'Y', [o_name] = @name, [o_updatetimestamp] = getutcdate()
                                    output {0}
                                    where [o_subscrid] = @subscrid;", MakeOutColumnList("inserted"));
                                              var pRowid = cmd.CreateParameter();
                                              pRowid.ParameterName = "@subscrid";
                                              pRowid.Direction = ParameterDirection.Input;
                                              pRowid.Value = new Decimal(rowId);
                                              cmd.Parameters.Add(pRowid);
                                              var pName = cmd.CreateParameter();
                                              pName.ParameterName = "@name";
                                              pName.DbType = DbType.String;
                                              pName.Direction = ParameterDirection.Input;
                                              pName.Value = externalId;
                                              cmd.Parameters.Add(pName);
                                              var entries0 = ExecuteSelect(cmd);
                                              var entry0 = entries0.SingleOrDefault();
                                              return
                                                  entry0;

                                          }
                        );
            return entry;
        }


        /// <summary>
        /// Reads one subscription by id without changing it, using the "rs" alias for the column
        /// prefix, and returns null when absent.
        /// </summary>
        public RootSubscriptionEntry GetSubscription(
                                                        IScopedConnection connection, UInt64 rowId)
        {
            var entry =
                ScopedCommand.Process(
                                      connection,
                                      cmd =>
                                          {
                                              cmd.CommandText = String.Format(@"
                            select {0} from rev_subscriber rs
                                    where [o_subscrid] = @subscrid;", MakeOutColumnList("rs"));
                                              var pRowid = cmd.CreateParameter();
                                              pRowid.ParameterName = "@subscrid";
                                              pRowid.Direction = ParameterDirection.Input;
                                              pRowid.Value = new Decimal(rowId);
                                              cmd.Parameters.Add(pRowid);
                                              var entries0 = ExecuteSelect(cmd);
                                              var entry0 = entries0.SingleOrDefault();
                                              return
                                                  entry0;

                                          }
                        );
            return entry;
        }

        /// <summary>
        /// Touch a subscription by refreshing its update timestamp
        /// </summary>
        public RootSubscriptionEntry TouchSubscription(
                                                       IScopedConnection connection, UInt64 rowId)
        {
            var entry =
                ScopedCommand.Process(
                                      connection,
                                      cmd =>
                                      {
                                          // Only o_updatetimestamp changes. The OUTPUT clause
                                          // returns the full refreshed row, or nothing when the id
                                          // does not exist, giving null.
                                          cmd.CommandText = String.Format(@"
                            update rev_subscriber 
                                    set [o_updatetimestamp] = getutcdate()
                                    output {0}
                                    where [o_subscrid] = @subscrid;", MakeOutColumnList("inserted"));
                                          var pRowid = cmd.CreateParameter();
                                          pRowid.ParameterName = "@subscrid";
                                          pRowid.Direction = ParameterDirection.Input;
                                          pRowid.Value = new Decimal(rowId);
                                          cmd.Parameters.Add(pRowid);
                                          var entries0 = ExecuteSelect(cmd);
                                          var entry0 = entries0.SingleOrDefault();
                                          return
                                              entry0;

                                      }
                        );
            return entry;
        }


        /// <summary>
        /// Resets enabled, ready and active to 'N' and clears the start timestamp in one step. Only
        /// rows currently enabled ('Y') qualify, so disabling twice returns null the second time.
        /// </summary>
        public RootSubscriptionEntry DisableSubscription(
                                                        IScopedConnection connection, UInt64 rowId)
        {
            var entry =
                ScopedCommand.Process(
                                      connection,
                                      cmd =>
                                          {
                                              cmd.CommandText = String.Format(@"
                            update rev_subscriber 
                                    set [o_isenabled] = N'N', [o_isready] = N'N', [o_isactive] = N'N', [o_starttimestamp] = null, [o_updatetimestamp] = getutcdate()
                                    output {0}
                                    where [o_isenabled] = N'Y' and [o_subscrid] = @subscrid;", MakeOutColumnList("inserted"));
                                              var pRowid = cmd.CreateParameter();
                                              pRowid.ParameterName = "@subscrid";
                                              pRowid.Direction = ParameterDirection.Input;
                                              pRowid.Value = new Decimal(rowId);
                                              cmd.Parameters.Add(pRowid);
                                              var entries0 = ExecuteSelect(cmd);
                                              var entry0 = entries0.SingleOrDefault();
                                              return
                                                  entry0;

                                          }
                        );
            return entry;
        }


        /// <summary>
        /// Deletes the row by id. A missing id is not reported because the affected-row count from
        /// ExecuteNonQuery is ignored.
        /// </summary>
        public void RemoveRootSubscription(
                                                        IScopedConnection connection, UInt64 rowId)
        {
            ScopedCommand.Process(
                                  connection,
                                  cmd =>
                                      {
                                          cmd.CommandText =
                                              @"
                        delete from rev_subscriber where [o_subscrid] = @rowid;";

                                          var pUid = cmd.CreateParameter();
                                          pUid.ParameterName = "@rowid";
                                          pUid.Direction = ParameterDirection.Input;
                                          pUid.Value = new Decimal(rowId);
                                          cmd.Parameters.Add(pUid);
                                          cmd.ExecuteNonQuery();

                                      }
                    );
        }


        /// <summary>
        /// Shared row reader for both plain selects and update statements with OUTPUT. A row whose
        /// first column is NULL raises DataException instead of being skipped. The reader is
        /// disposed before the list is returned.
        /// </summary>
        protected List<RootSubscriptionEntry> ExecuteSelect(
                                                        DbCommand cmd)
        {
            var entries = new List<RootSubscriptionEntry>();
            using (var reader = cmd.ExecuteReader())
            {
                while (reader.Read())
                {
                    var entry = ReadSubscriptionEntry(reader);
                    if (entry == null)
                    {
                        throw new DataException();
                    }
                    entries.Add(entry);
                }
            }
            return entries;
        }


        /// <summary>
        /// Single upsert behind the Ensure* methods: a MERGE keyed on o_subscrguid inserts a new
        /// row or, only when updateExisting is true, updates the enabled and published flags of the
        /// existing one. gotEnabled is true when the row was inserted or its previous o_isenabled
        /// was not exactly "Y".
        /// </summary>
        private RootSubscriptionEntry EnsureSubscription(
                                                        IScopedConnection connection,
                                                        Guid subscriber,
                                                        string subscriberName,
                                                        Guid project,
                                                        bool isEnabled,
                                                        bool isPublished, bool updateExisting,
                                                        out bool gotEnabled)
        {
            // A local is needed because an out parameter cannot be captured inside the lambda; its
            // value is copied to gotEnabled after Process returns.
            var gotEnabledLocal = false;
            var entry =
                ScopedCommand.Process(
                                      connection,
                                      cmd =>
                                          {
                                              var outColumns = MakeOutColumnArray("inserted");
                                              // {1} is "" or "--". With "--" the two WHEN MATCHED
                                              // lines become SQL comments, so an existing row is
                                              // neither updated nor output. The UPDLOCK hint takes
                                              // update locks on target rows the merge reads.
                                              var sql = String.Format(@"
                            merge rev_subscriber with (UPDLOCK) as target 
                            using (values (@name, @subscrguid, @guid, @isenabled, @ispublished)) 
                                as source ([o_name], [o_subscrguid], [o_rootobjguid], [o_isenabled], [o_ispublished]) 
                                on target.[o_subscrguid] = source.[o_subscrguid]
                            {1} when matched then 
                            {1}     update set target.[o_isenabled] = source.[o_isenabled], target.[o_ispublished] = source.[o_ispublished], target.[o_updatetimestamp] = getutcdate()
                            when not matched then 
                                insert ([o_name], [o_subscrguid], [o_rootobjguid], [o_isenabled], [o_isready], [o_isactive], [o_ispublished], [o_updatetimestamp]) 
                                values (source.[o_name], source.[o_subscrguid], source.[o_rootobjguid], source.[o_isenabled], N'N', N'N', source.[o_ispublished], getutcdate())
                            output {0}, deleted.[o_isenabled] wasEnabled;", String.Join(",", outColumns), updateExisting ? "" : "--"); cmd.CommandText = sql;

                                              // On update, only the two flags and the timestamp
                                              // change; o_name and o_rootobjguid keep their stored
                                              // values. New rows always start with o_isready and
                                              // o_isactive set to 'N'.
                                              var pName = cmd.CreateParameter();
                                              pName.ParameterName = "@name";
                                              pName.DbType = DbType.String;
                                              pName.Direction = ParameterDirection.Input;
                                              pName.Value = subscriberName;
                                              cmd.Parameters.Add(pName);
                                              var pSubscrGuid = cmd.CreateParameter();
                                              pSubscrGuid.ParameterName = "@subscrguid";
                                              pSubscrGuid.DbType = DbType.Guid;
                                              pSubscrGuid.Direction = ParameterDirection.Input;
                                              pSubscrGuid.Value = subscriber;
                                              cmd.Parameters.Add(pSubscrGuid);
                                              var pRootObjectGuid = cmd.CreateParameter();
                                              pRootObjectGuid.ParameterName = "@guid";
                                              pRootObjectGuid.DbType = DbType.Guid;
                                              pRootObjectGuid.Direction = ParameterDirection.Input;
                                              pRootObjectGuid.Value = project;
                                              cmd.Parameters.Add(pRootObjectGuid);
                                              var pIsEnabled = cmd.CreateParameter();
                                              pIsEnabled.ParameterName = "@isenabled";
                                              pIsEnabled.DbType = DbType.String;
                                              pIsEnabled.Direction = ParameterDirection.Input;
                                              // Flags are written as "Y"/"N" text, the same
                                              // encoding ReadSubscriptionEntry decodes.
                                              pIsEnabled.Value = isEnabled ? "Y" : "N";
                                              cmd.Parameters.Add(pIsEnabled);
                                              var pIsPublished = cmd.CreateParameter();
                                              pIsPublished.ParameterName = "@ispublished";
                                              pIsPublished.DbType = DbType.String;
                                              pIsPublished.Direction = ParameterDirection.Input;
                                              pIsPublished.Value = isPublished ? "Y" : "N";
                                              cmd.Parameters.Add(pIsPublished);
                                              using(var reader = cmd.ExecuteReader()) {
                                                  // No output row means the merge matched an existing
                                                  // row with the update branch commented out. That is
                                                  // expected when updateExisting is false and returns
                                                  // null. With updateExisting true, either branch
                                                  // outputs a row, so an empty result is treated as
                                                  // KeyNotFoundException.
                                                  if (!reader.Read())
                                                  {
                                                      if (!updateExisting)
                                                      {
                                                          return null;
                                                      }
                                                      throw new KeyNotFoundException();
                                                  }
                                                  var entry0 = ReadSubscriptionEntry(reader);
                                                  if (entry0 == null)
                                                  {
                                                      throw new DataException();
                                                  }
                                                  // wasEnabled follows the 11 output columns, so its
                                                  // zero-based index is 11, the count of outColumns.
                                                  var wasEnabledOffset = outColumns.Count();
                                                  // For an insert, deleted.[o_isenabled] is NULL, so
                                                  // gotEnabled is true. For an update from 'N' it is
                                                  // true, and from 'Y' it is false. This comparison is
                                                  // case-sensitive, unlike the flag parsing in
                                                  // ReadSubscriptionEntry.
                                                  gotEnabledLocal = reader.IsDBNull(wasEnabledOffset) || reader.GetString(wasEnabledOffset) != "Y";
                                                  return entry0;
                                              }

                                          }
                        );
            // The entry is the merged row as output by the statement, or null in the no-update
            // case described above.
            gotEnabled = gotEnabledLocal;
            return entry;
        }
    }
}
