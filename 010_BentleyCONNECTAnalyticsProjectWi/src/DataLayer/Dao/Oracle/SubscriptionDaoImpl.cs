/*
 * Reads and changes subscription rows in the Oracle table rev_subscriber, using plain SQL selects
 * and stored procedures in rev_record_package. Each public method runs on the caller's
 * IScopedConnection through ScopedCommand.Process. Rows come back through ExecuteSelect for SQL
 * text, or through ExecuteOutParamSelect and EnsureSubscription for procedures that return a
 * cursor in an output parameter. Every row becomes a RootSubscriptionEntry in
 * ReadSubscriptionEntry, which reads columns by position, so the order set in MakeOutColumnArray
 * is a contract with both the SQL here and the procedures. The Ensure* entry points differ only in
 * the enabled, published and update-existing flags they pass to the one private
 * EnsureSubscription.
 */
using System.Data;
using System.Data.Common;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils;
using System;
using System.Collections.Generic;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao.Oracle
{
    /// <summary>
    /// Oracle implementation of ISubscriptionDao; derived classes must supply the maintenance
    /// listing and the datasource guid lookup, everything else is shared here.
    /// </summary>
    internal abstract class SubscriptionDaoImpl : ISubscriptionDao
    {
        #region List of stuff

        /// <summary>
        /// Oracle helper fetched once per instance; used only to append the cursor output parameter
        /// before a stored procedure is executed.
        /// </summary>
        private readonly ISchemaWisdom m_schemaWisdom = SchemaWisdomFactory.GetWisdom(DatabaseType.Oracle);

        public abstract List<RootSubscriptionEntry> GetSubscriptionsForMaintenance(IScopedConnection connection);
        public abstract Guid GetDatasourceGuid(IScopedConnection connection);

        /// <summary>
        /// Create an alias.column array describing columns from the Subscriptions table, optionally with an alias from
        /// the caller.
        ///
        /// All out-paramed cursors must return columns in this order.
        /// </summary>
        /// <param name="alias">"from X table <code>alias</code></param>
        /// <returns>array of "alias.columnname" (or columnname if not alias).</returns>
        public string[] MakeOutColumnArray(string alias = null)
        {
            // Only a null alias gives no prefix: "rs" gives "rs.", null gives "", but an empty
            // string gives ".", so callers wanting bare names must pass null.
            var prefix = string.Format("{0}{1}", alias ?? "", alias != null ? "." : "");
            // Array index equals the ordinal ReadSubscriptionEntry reads, so moving or inserting
            // an entry shifts every GetXxx(n) call there.
            string[] is_order = {
                string.Format("{0}o_subscrid", prefix),        //  001 0
                string.Format("{0}o_rootobjguid", prefix),     //  002 1
                string.Format("{0}o_name", prefix),            //  003 2
                string.Format("{0}o_subscrguid", prefix),      //  004 3
                string.Format("{0}o_isenabled", prefix),       //  005 4
                string.Format("{0}o_isready", prefix),         //  006 5
                string.Format("{0}o_isactive", prefix),        //  007 6
                string.Format("{0}o_ispublished", prefix),     //  008 7
                string.Format("{0}o_revseqno", prefix),        //  009 8
                string.Format("{0}o_starttimestamp", prefix),  //  010 9
                string.Format("{0}o_updatetimestamp", prefix), //  011 10
            };
            // A fresh array is built on each call, so callers may modify the result without
            // affecting later calls.
            return is_order;
        }
        /// <summary>
        /// convenience routine, uses MakeOutColumnArray to create set of Program outcolumns and joins them together.
        /// </summary>
        /// <param name="alias">optional, describe each column as "from table alias"</param>
        /// <returns>"Sub.o_subscrid,Sub.o_rootobjguid,...." (or "o_subscrid,....")</returns>
        public string MakeOutColumnList(string alias = null)
        {
            // No spaces are inserted, so the result drops straight into a select list, e.g.
            // MakeOutColumnList("rs") gives
            // "rs.o_subscrid,rs.o_rootobjguid,...,rs.o_updatetimestamp".
            return string.Join(",", MakeOutColumnArray(alias));
        }
        /// <summary>
        /// Create a subscription entry from the current position in the input DbDataReader.
        /// </summary>
        /// <param name="reader">has a row of Subscription data table</param>
        /// <returns>RootSubscriptionEntry (think "record"); NULL if the id column is null</returns>
        public RootSubscriptionEntry ReadSubscriptionEntry(DbDataReader reader)
        {
            // A null id marks a row that is not a subscription; ExecuteSelect,
            // ExecuteOutParamSelect and EnsureSubscription turn that null into a DataException.
            bool isNull = reader.IsDBNull(0);
            if (isNull) return null;
            var subscribeId = reader.GetDecimal(0);
            // Guid columns hold raw bytes; the byte order matches Guid.ToByteArray used when
            // binding guids below, so values round-trip, and a value that is not 16 bytes makes
            // the Guid constructor throw.
            var rootObjectGuid = new Guid((byte[])reader.GetValue(1));
            var name = reader.GetString(2);
            var subscribeGuid = new Guid((byte[])reader.GetValue(3));
            // Flags are "Y"/"N" text; the comparison ignores case, so "y" is true and any other
            // text, "N" included, is false. Columns 4 to 8 and 10 are read without null checks,
            // unlike column 9.
            var isEnabled = string.Equals("Y", reader.GetString(4), StringComparison.InvariantCultureIgnoreCase);
            // Column 5 is o_isready in MakeOutColumnArray; its value is carried in isSelected.
            var isSelected = string.Equals("Y", reader.GetString(5), StringComparison.InvariantCultureIgnoreCase);
            var isActive = string.Equals("Y", reader.GetString(6), StringComparison.InvariantCultureIgnoreCase);
            var isPublished = string.Equals("Y", reader.GetString(7), StringComparison.InvariantCultureIgnoreCase);
            // Oracle NUMBER arrives as decimal; the explicit casts to ulong below throw
            // OverflowException for negative or too-large values and drop any fraction.
            var revSequence = reader.GetDecimal(8);
            // Only the start timestamp may be null; a null there becomes an empty nullable instead
            // of calling GetUtcTime.
            var startTime = reader.IsDBNull(9) ? default(UtcDateTime?) : reader.GetUtcTime(9);
            var updateTime = reader.GetUtcTime(10);
            // The constructor's argument order differs from the column order: subscriber guid
            // comes before name and root guid after it, and update time comes before start time.
            var result = new RootSubscriptionEntry((ulong)subscribeId, subscribeGuid, name, rootObjectGuid,
                isEnabled, isSelected, isActive, isPublished, (ulong)revSequence, updateTime, startTime);
            return result;
        }
        public RootSubscriptionEntry FindSubscription(IScopedConnection connection, Guid subscriber)
        {
            // Finds the row whose subscriber guid equals the given one; the guid is bound as bytes
            // in ToByteArray order to match the stored value.
            var list = ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = string.Format("select {0} from rev_subscriber where o_subscrguid = :subscrguid",
                    MakeOutColumnList());

                var paramSubscrGuid = cmd.CreateParameter();
                paramSubscrGuid.ParameterName = ":subscrguid";
                paramSubscrGuid.DbType = DbType.Binary;
                paramSubscrGuid.Direction = ParameterDirection.Input;
                paramSubscrGuid.Value = subscriber.ToByteArray();
                cmd.Parameters.Add(paramSubscrGuid);
                return ExecuteSelect(cmd);
            });
            // Gives null when no row matches; SingleOrDefault throws InvalidOperationException if
            // more than one row has this guid.
            return list.SingleOrDefault();
        }
        public List<RootSubscriptionEntry> GetRootSubscribers(IScopedConnection connection)
        {
            var list = ScopedCommand.Process(connection, cmd =>
            {
                // Unfiltered: every row in rev_subscriber, in whatever order the database returns.
                cmd.CommandText = string.Format("select {0} from rev_subscriber",
                    MakeOutColumnList());

                return ExecuteSelect(cmd);
            });
            return list;
        }
        public List<RootSubscriptionEntry> GetPublishedSubscribers(IScopedConnection connection)
        {
            var list = ScopedCommand.Process(connection, cmd =>
            {
                // Filters on the uppercase literal 'Y' in SQL, while ReadSubscriptionEntry accepts
                // either case when mapping the flag.
                cmd.CommandText = string.Format("select {0} from rev_subscriber where o_ispublished='Y'",
                    MakeOutColumnList());

                return ExecuteSelect(cmd);
            });
            return list;
        }
        /// <summary>
        /// Really 'exists subscription and is enabled OR creates an enabled root subscription'.
        ///
        /// This call does not guarantee that the subscription will be selected and 'recordable'.
        /// </summary>
        /// <param name="connection">IScopedConnection; the session holding this post context</param>
        /// <param name="subscriber">client guid for subscriber</param>
        /// <param name="subscriberName">named subscriber; could be subscribing directory name</param>
        /// <param name="rootObjectGuid">project guid</param>
        /// <returns>subscription record</returns>
        public RootSubscriptionEntry EnsureEnabledSubscription(IScopedConnection connection, Guid subscriber,
            string subscriberName, Guid rootObjectGuid)
        {
            bool wasEnabled;
            // Same as the out overload with the enabled flag discarded; not found raises
            // KeyNotFoundException because updateExisting is true.
            return EnsureEnabledSubscription(connection,subscriber,subscriberName,rootObjectGuid,out wasEnabled);
        }
        public void EnsureCandidateSubscription(IScopedConnection connection, Guid subscriber, Guid rootObjectGuid)
        {
            bool ignoreWasEnabled;
            // Disabled but published, with updateExisting false: an empty name is sent as a single
            // space, and if the procedure returns no row nothing is thrown; the entry is dropped
            // either way.
            EnsureSubscription(connection, subscriber, "", rootObjectGuid, false,true,false,out ignoreWasEnabled);
        }
        public RootSubscriptionEntry EnsureEnabledSubscription(IScopedConnection connection, Guid subscriber,
            string subscriberName, Guid rootObjectGuid, out bool gotEnabled)
        {
            // Enabled and published with updateExisting true, so a missing result row throws
            // KeyNotFoundException instead of returning null.
            return EnsureSubscription(connection, subscriber, subscriberName, rootObjectGuid,
                true, true, true, out gotEnabled);
        }
        public RootSubscriptionEntry EnsureUnpublishedSubscription(IScopedConnection connection, Guid subscriber,
            string subscriberName, Guid rootObjectGuid, out bool gotEnabled)
        {
            // Like EnsureEnabledSubscription but with the published flag "N".
            return EnsureSubscription(connection, subscriber, subscriberName, rootObjectGuid,
                true, false, true, out gotEnabled);
        }
        public List<RootSubscriptionEntry> SetRootSubscriptionsReady(IScopedConnection connection)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                // Takes no inputs; the procedure's cursor may hold any number of rows, and all are
                // returned.
                cmd.CommandText = "rev_record_package.set_root_subscriptions_ready";
                cmd.CommandType = CommandType.StoredProcedure;
                return ExecuteOutParamSelect(cmd);
            });
        }
        public RootSubscriptionEntry ActivateSubscription(IScopedConnection connection, ulong rowId)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = "rev_record_package.activate_subscription";
                cmd.CommandType = CommandType.StoredProcedure;
                var param = cmd.CreateParameter();
                param.ParameterName = "subscrid";
                param.Direction = ParameterDirection.Input;
                // ulong converts to decimal without loss. Procedure parameters are named without a
                // colon, unlike the ":name" placeholders used in SQL text.
                param.Value = (decimal)rowId;
                cmd.Parameters.Add(param);
                // Null when the procedure returns an empty cursor; more than one row throws
                // InvalidOperationException.
                return ExecuteOutParamSelect(cmd).SingleOrDefault();
            });
        }
        public RootSubscriptionEntry ActivateSubscriptionSynchronously(IScopedConnection connection, ulong rowId)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                // Same inputs and result shape as ActivateSubscription, only the procedure name
                // differs.
                cmd.CommandText = "rev_record_package.activate_subscription_sync";
                cmd.CommandType = CommandType.StoredProcedure;
                var param = cmd.CreateParameter();
                param.ParameterName = "subscrid";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)rowId;
                cmd.Parameters.Add(param);
                return ExecuteOutParamSelect(cmd).SingleOrDefault();
            });
        }
        public RootSubscriptionEntry EnableSubscription(IScopedConnection connection, ulong rowId)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = "rev_record_package.enable_subscription";
                cmd.CommandType = CommandType.StoredProcedure;
                var param = cmd.CreateParameter();
                param.ParameterName = "subscrid";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)rowId;
                cmd.Parameters.Add(param);
                return ExecuteOutParamSelect(cmd).SingleOrDefault();
            });
        }
        public RootSubscriptionEntry EnableSubscription(IScopedConnection connection, ulong rowId, string externalId)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                // The external id goes under the parameter named "name" exactly as given, without
                // the blank substitution EnsureSubscription applies.
                cmd.CommandText = "rev_record_package.enable_subscription_ext";
                cmd.CommandType = CommandType.StoredProcedure;
                var param = cmd.CreateParameter();
                param.ParameterName = "subscrid";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)rowId;
                cmd.Parameters.Add(param);
                param = cmd.CreateParameter();
                param.ParameterName = "name";
                param.DbType = DbType.String;
                param.Direction = ParameterDirection.Input;
                param.Value = externalId;
                cmd.Parameters.Add(param);
                return ExecuteOutParamSelect(cmd).SingleOrDefault();
            });
        }
        public RootSubscriptionEntry GetSubscription(IScopedConnection connection, ulong rowId)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                // Uses the "rs" alias on both the table and the column list so the prefixed names
                // resolve.
                cmd.CommandText = string.Format(@"
                            select {0} from rev_subscriber rs
                                    where o_subscrid = :subscrid", MakeOutColumnList("rs"));
                var paramSubscrId = cmd.CreateParameter();
                paramSubscrId.ParameterName = ":subscrid";
                paramSubscrId.Direction = ParameterDirection.Input;
                paramSubscrId.Value = (decimal)rowId;
                cmd.Parameters.Add(paramSubscrId);
                // Null when no row has this id.
                return ExecuteSelect(cmd).SingleOrDefault();
            });
        }
        public RootSubscriptionEntry TouchSubscription(IScopedConnection connection, ulong rowId)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                // Same call shape as the other single-id procedures: one "subscrid" input, then
                // the cursor, returning the row it yields.
                cmd.CommandText = "rev_record_package.touch_subscription";
                cmd.CommandType = CommandType.StoredProcedure;
                var param = cmd.CreateParameter();
                param.ParameterName = "subscrid";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)rowId;
                cmd.Parameters.Add(param);
                return ExecuteOutParamSelect(cmd).SingleOrDefault();
            });
        }
        public RootSubscriptionEntry DisableSubscription(IScopedConnection connection, ulong rowId)
        {
            return ScopedCommand.Process(connection, cmd =>
            {
                // Returns the row from the procedure's cursor, or null if that cursor is empty.
                cmd.CommandText = "rev_record_package.disable_subscription";
                cmd.CommandType = CommandType.StoredProcedure;
                var param = cmd.CreateParameter();
                param.ParameterName = "subscrid";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal)rowId;
                cmd.Parameters.Add(param);
                return ExecuteOutParamSelect(cmd).SingleOrDefault();
            });
        }
        public void RemoveRootSubscription(IScopedConnection connection, ulong rowId)
        {
            ScopedCommand.Process(connection, cmd =>
            {
                // Plain delete by id; the affected-row count from ExecuteNonQuery is ignored, so
                // an unknown id does nothing and raises nothing.
                cmd.CommandText = @"delete from rev_subscriber where o_subscrid = :rownr";

                var param = cmd.CreateParameter();
                param.ParameterName = ":rownr";
                param.Direction = ParameterDirection.Input;
                param.Value = (decimal) rowId;
                cmd.Parameters.Add(param);
                cmd.ExecuteNonQuery();
                return;
            });
        }
        #endregion
        #region db-specific type: select
        /// <summary>
        /// Materializes every row before the reader is disposed; one row with a null id aborts the
        /// whole read with DataException.
        /// </summary>
        protected List<RootSubscriptionEntry> ExecuteSelect(DbCommand cmd)
        {
            var results = new List<RootSubscriptionEntry>();
            using (var reader = cmd.ExecuteReader())
            {
                while (reader.Read())
                {
                    var entry = ReadSubscriptionEntry(reader);
                    if (entry == null) throw new DataException();
                    results.Add(entry);
                }
            }
            return results;
        }
        /// <summary>
        /// Appends the cursor parameter after the caller's inputs, then reads it exactly like
        /// ExecuteSelect, so callers must add their inputs before calling this.
        /// </summary>
        protected List<RootSubscriptionEntry> ExecuteOutParamSelect(DbCommand cmd)
        {
            m_schemaWisdom.AddCursorParam(cmd);
            var results = new List<RootSubscriptionEntry>();
            using (var reader = cmd.ExecuteReader())
            {
                while (reader.Read())
                {
                    var entry = ReadSubscriptionEntry(reader);
                    if (entry == null) throw new DataException();
                    results.Add(entry);
                }
            }
            return results;
        }
        #endregion
        /// <summary>
        /// Really 'create an named enabled or disabled root subscription if it does not exist'.
        /// </summary>
        /// <param name="connection">IScopedConnection; the session holding this post context</param>
        /// <param name="subscriber">client guid for subscriber</param>
        /// <param name="subscriberName">named subscriber; could be subscribing directory name</param>
        /// <param name="project">project guid</param>
        /// <param name="isEnabled">FALSE for 'disabled', TRUE for 'enabled'</param>
        /// <param name="isPublished">TRUE for root published subscription</param>
        /// <param name="updateExisting">FALSE for returning NULL if no row comes back; TRUE for throwing an exception if no row comes back.</param>
        /// <param name="gotEnabled">TRUE if the subscription was not enabled before the call</param>
        /// <returns>subscription record, or NULL if no row comes back and updateExisting is FALSE.</returns>
        private RootSubscriptionEntry EnsureSubscription(IScopedConnection connection,
            Guid subscriber, string subscriberName, Guid project, bool isEnabled, bool isPublished, bool updateExisting,
            out bool gotEnabled)
        {
            // Out parameters cannot be used inside a lambda, so the flag is captured in a local
            // and copied out after Process returns.
            var gotEnabledLocal = false;
            var res = ScopedCommand.Process(connection, cmd =>
            {
                cmd.CommandText = "rev_record_package.ensure_subscription";
                cmd.CommandType = CommandType.StoredProcedure;
                var param = cmd.CreateParameter();
                param.ParameterName = "subscrguid";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = subscriber.ToByteArray();
                cmd.Parameters.Add(param);
                param = cmd.CreateParameter();
                param.ParameterName = "name";
                param.DbType = DbType.String;
                param.Direction = ParameterDirection.Input;
                // Both null and empty names are sent as a single space.
                param.Value = !string.IsNullOrEmpty(subscriberName) ? subscriberName : " "; // must not be empty
                cmd.Parameters.Add(param);

                param = cmd.CreateParameter();
                param.ParameterName = "guid";
                param.DbType = DbType.Binary;
                param.Direction = ParameterDirection.Input;
                param.Value = project.ToByteArray();
                cmd.Parameters.Add(param);
                param = cmd.CreateParameter();
                param.ParameterName = "isenabled";
                param.DbType = DbType.String;
                param.Direction = ParameterDirection.Input;
                param.Value = isEnabled ? "Y" : "N";
                cmd.Parameters.Add(param);
                param = cmd.CreateParameter();
                param.ParameterName = "ispublished";
                param.DbType = DbType.String;
                param.Direction = ParameterDirection.Input;
                param.Value = isPublished ? "Y" : "N";
                cmd.Parameters.Add(param);
                param = cmd.CreateParameter();
                param.ParameterName = "updexisting";
                param.DbType = DbType.String;
                param.Direction = ParameterDirection.Input;
                param.Value = updateExisting ? "Y" : "N";
                cmd.Parameters.Add(param);
                // Output flag sized for one character; the procedure reports in it whether the
                // subscription was enabled before the call.
                var wasEnabledParam = cmd.CreateParameter();
                wasEnabledParam.ParameterName = "wasenabled";
                wasEnabledParam.DbType = DbType.String;
                wasEnabledParam.Size = 1;
                wasEnabledParam.Direction = ParameterDirection.Output;
                cmd.Parameters.Add(wasEnabledParam);

                // The cursor parameter goes after all named inputs and the wasenabled output.
                m_schemaWisdom.AddCursorParam(cmd);
                using (var reader = cmd.ExecuteReader())
                {
                    // An empty cursor gives null when updateExisting is false (gotEnabled stays
                    // false), otherwise KeyNotFoundException.
                    if (!reader.Read())
                    {
                        if (!updateExisting) return null;
                        throw new KeyNotFoundException();
                    }
                    // Only the first row is read; any further rows in the cursor are ignored.
                    var entry = ReadSubscriptionEntry(reader);
                    if (entry == null) throw new DataException();
                    // True whenever the output is not the string "Y": "N" gives true, "Y" gives
                    // false, and null or a non-string value also give true.
                    gotEnabledLocal = (wasEnabledParam.Value as string) != "Y";
                    return entry;
                }
            });
            // Reached only if Process returned; an exception inside it propagates before
            // gotEnabled is set.
            gotEnabled = gotEnabledLocal;
            return res;
        }
    }
}
