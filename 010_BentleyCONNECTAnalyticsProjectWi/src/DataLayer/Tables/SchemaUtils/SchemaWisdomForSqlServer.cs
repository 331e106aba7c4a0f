/*
 * Generates the SQL Server objects and statements used to capture revisions of hooked tables. For
 * each table it builds a _rev shadow table mirroring the source columns and triggers that copy
 * inserted or deleted rows into it. It also builds a snapshot procedure that writes rows tagged S,
 * and a capture/enqueue procedure that moves one captured row into rev_distr_records and
 * rev_distr_queue. Column definitions come from GetTableColumns, and GetDataFillLines is the
 * insert builder shared by the triggers and the snapshot procedure. Beyond that it supplies
 * existence checks, guarded drops, object names, and the prefix and typing rules for parameters.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Linq;
using System.Reflection;
using System.Text;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils
{
    internal class SchemaWisdomForSqlServer : SchemaWisdomAbc
    {
        /// <summary>
        /// XML data is stored in an unbounded varchar column on SQL Server.
        /// </summary>
        public override string GetXmlDataType()
        {
            return "[varchar](max)";
        }

        /// <summary>
        /// Both parameters and variables use the @ prefix in T-SQL.
        /// </summary>
        public override string ParamPrefix
        {
            get { return "@"; }
        }

        public override string VarPrefix
        {
            get { return "@"; }
        }

        /// <summary>
        /// SQL Server needs no final rewriting of generated statements, so they pass through
        /// unchanged.
        /// </summary>
        public override string FinalProcessStatement(string statement)
        {
            return statement;
        }

        /// <summary>
        /// ToAggregatable casts NativeGuid expressions to binary(16), and ToAggregated casts them
        /// back to uniqueidentifier, a round trip between two 16-byte forms. All other id types use
        /// the base class rules.
        /// </summary>
        protected override string ToAggregatable(IdType type, string expression)
        {
            if (type == IdType.NativeGuid)
            {
                return string.Format("cast({0} as binary(16))", expression);
            }

            return base.ToAggregatable(type, expression);
        }

        protected override string ToAggregated(IdType type, string expression)
        {
            if (type == IdType.NativeGuid)
            {
                return string.Format("cast({0} as uniqueidentifier)", expression);
            }

            return base.ToAggregated(type, expression);
        }

        /// <summary>
        /// Dispatches on object kind to a script that sets the given variable. Kinds other than
        /// table, trigger or procedure throw NotImplementedException.
        /// </summary>
        public override string GetObjectVerificationScript(DbObjectType objectType, string objectName, string parameterName, CheckType checkType)
        {
            switch (objectType)
            {
                case DbObjectType.Table:
                    return GetSingleTableVerificationScript(objectName, parameterName, checkType);

                case DbObjectType.Trigger:
                    return GetSingleTriggerVerificationScript(objectName, parameterName, checkType);

                case DbObjectType.Procedure:
                    return GetSingleProcedureVerificationScript(objectName, parameterName, checkType);

                default:
                    throw new NotImplementedException();
            }
        }

        /// <summary>
        /// Builds a guarded drop that first checks the object exists in the dbo schema, so running
        /// it on an absent object does nothing. Other object kinds throw.
        /// </summary>
        public override string GetObjectDropIfExistsStatement(DbObjectType objectType, string objectName)
        {
            switch (objectType)
            {
                case DbObjectType.Table:
                    return GetDropTableIfExistsScript(objectName);

                case DbObjectType.Trigger:
                    return GetDropTriggerIfExistsScript(objectName);

                case DbObjectType.Procedure:
                    return GetDropProcedureIfExistsScript(objectName);

                default:
                    throw new NotImplementedException();
            }
        }

        #region Conditionals
        /// <summary>
        /// Parameter binding needs no adjustment and no cursor parameter is added on SQL Server, so
        /// both hooks are empty.
        /// </summary>
        public override void FixParameterBinding(DbCommand cmd)
        {
        }

        public override void AddCursorParam(DbCommand cmd)
        {
        }

        /// <summary>
        /// Every integer type maps to Decimal, which fits the numeric(20,0) parameters of the
        /// generated procedures: the largest ulong, 18446744073709551615, has 20 digits. DateTime
        /// maps to DateTime2 to match the datetime2 columns. Any other value, null included, is
        /// assigned without setting DbType here.
        /// </summary>
        public override void FillParameterFromValue(DbParameter param, object value)
        {
            if (value is Guid)
            {
                param.DbType = DbType.Guid;
                param.Value = (Guid)value;
            }
            else if (value is int)
            {
                param.DbType = DbType.Decimal;
                param.Value = new decimal((int)value);
            }
            else if (value is long)
            {
                param.DbType = DbType.Decimal;
                param.Value = new decimal((long)value);
            }
            else if (value is uint)
            {
                param.DbType = DbType.Decimal;
                param.Value = new decimal((uint)value);
            }
            else if (value is ulong)
            {
                param.DbType = DbType.Decimal;
                param.Value = new decimal((ulong)value);
            }
            else if (value is DateTime)
            {
                param.DbType = DbType.DateTime2;
                param.Value = value;
            }
            else if (value is string)
            {
                param.DbType = DbType.String;
                param.Value = value;
            }
            else
            {
                param.Value = value;
            }
        }
        #endregion

        /// <summary>
        /// Table T gets the shadow revision table T_rev.
        /// </summary>
        public override string GetRevTableName(string table)
        {
            return string.Format("{0}_rev", table);
        }

        /// <summary>
        /// Names end in d, u or i for delete, update and insert, e.g. T_rev_trigger_u; any other
        /// type yields ?.
        /// </summary>
        public override string GetTriggerName(string table, TriggerType type)
        {
            return string.Format("{0}_rev_trigger_{1}", table, type==TriggerType.Delete ? "d" : (type == TriggerType.Update ? "u" : (type == TriggerType.Instert ? "i" : "?")));
        }

        public override string GetSnapProcedureName(string table)
        {
            return string.Format("{0}_rev_snap_proc", table);
        }

        /// <summary>
        /// Percent signs are stripped from the table name, so abc% gives abc_enqueue_proc.
        /// </summary>
        public override string GetCaptureEnqueueProcedureName(string table)
        {
            return string.Format("{0}_enqueue_proc", table.Replace("%",""));
        }

        #region Statements
        private string GetDropTriggerIfExistsScript(string triggerName)
        {
            return string.Format(@"if exists (select null from sys.triggers where object_id = object_id(N'[dbo].[{0}]')) drop trigger {0}", triggerName);
        }

        private string GetDropProcedureIfExistsScript(string procName)
        {
            return string.Format(@"if exists (select null from sys.procedures where object_id = object_id(N'[dbo].[{0}]')) drop procedure {0}", procName);
        }

        private string GetDropTableIfExistsScript(string tableName)
        {
            return string.Format(@"if exists (select null from sys.tables where object_id = object_id(N'[dbo].[{0}]')) drop table {0}", tableName);
        }

        /// <summary>
        /// Builds the insert into the _rev table. The column list always starts with o_revtime and
        /// o_revoper, filled with getutcdate() and the quoted operation letter. o_revid and
        /// o_revseqno are left out because the rev table fills them itself, as identity and
        /// rowversion. Then come @ parameters (fromValues), one XML column plus the id columns
        /// (dynamic tables), or an r. copy of each column. For the select forms, the caller appends
        /// the FROM part.
        /// </summary>
        private IEnumerable<string> GetDataFillLines(HookedTable table, char operation, bool fromValues, ICollection<string> columns, string output = null, string top = null)
        {
            var result = new List<string> { string.Format("insert into {0} (", GetRevTableName(table.Name)), "\t[o_revtime] ,", "\t[o_revoper] ," };
            // With columns a and b this adds a tab, [a] and a comma, then a tab, [b] and a closing
            // parenthesis: the last column closes the list.
            result.AddRange(columns.Select((c, i) => string.Format("\t[{0}]{1}", c, i < columns.Count - 1 ? "," : ")")));

            // The optional OUTPUT clause sits between the column list and the select, where T-SQL
            // expects it. The optional top text follows the select or values keyword.
            if (output != null) result.Add(output);
            result.Add(fromValues ? "values (" : "select ");
            if (top != null) result.Add(top);
            result.Add("\tgetutcdate() ,");
            result.Add(string.Format("\t'{0}',", operation));

            if (fromValues)
            {
                result.AddRange(columns.Select((c, i) => string.Format("@{0}{1}", c, i < columns.Count - 1 ? "," : "")));
                result.Add(")");
            }
            else if (table.IsDynamic)
            {
                // Dynamic tables store the whole source row serialized as XML in one element named
                // r, followed by the id columns. The column list the caller passes must line up
                // with that shape.
                result.Add("\t(select r.* for xml raw ('r')) xml,");
                result.AddRange(table.IdCols.Select((c, i) => string.Format("\tr.[{0}]{1}", c, i < table.IdCols.Length - 1 ? "," : "")));
            }
            else
            {
                result.AddRange(columns.Select((c, i) => string.Format("\tr.[{0}]{1}", c, i < columns.Count - 1 ? "," : "")));
            }

            return result;
        }

        private IEnumerable<string> GetTriggerLines(HookedTable table
            , TriggerType triggerType
            , bool previousVal
            , ICollection<string> columns)
        {
            // operation[0] later becomes the o_revoper letter: D, U or I.
            var operation = triggerType==TriggerType.Delete ? "DELETE" : (triggerType == TriggerType.Update ? "UPDATE" : (triggerType == TriggerType.Instert ? "INSERT" : "?"));

            var result = new List<string>
            {
                string.Format("CREATE TRIGGER {0}", GetTriggerName(table.Name, triggerType)),
                string.Format("ON {0}", table.Name),
                string.Format("FOR {0}", operation),
                "AS ",
                "BEGIN"
            };

            result.AddRange(GetDataFillLines(table, operation[0], false, columns));

            // Delete triggers read old rows from the deleted pseudo-table. Insert and update
            // triggers read the inserted rows, so an update records the row's new values.
            result.Add(previousVal ? "from deleted r" : "from inserted r");
            result.Add("END;");

            return result;
        }

        private IEnumerable<string> GetSnapshotStoredProcLines(HookedTable table, ICollection<DbColumnInfo> columns)
        {
            var result = new List<string>
                {
                    string.Format("CREATE PROCEDURE {0} (", GetSnapProcedureName(table.Name))
                    , string.Join(",", table.IdColsForInventory.Select((c, i) => string.Format("@id{0} {1}", i, (c.IdType == IdType.Int32 ? "integer" : (c.IdType == IdType.DateTime? "DATETIME2" : (table.IsBaseOriginal ? "char(36)" : "uniqueidentifier")))))), ", @sz integer)", "AS "
                };

            var output = string.Format("output {0}", string.Join(",", table.IdColsForInventory.Select(t => string.Format("inserted.[{0}]", t.Name))));
            result.AddRange(GetDataFillLines(table, 'S', false, columns.Select(c => c.Name).ToList(), output));

            result.AddRange(MakeSnapshotStoredProcFromPart(table.Name, table.IdColsForInventory));

            return result;
        }

        private IEnumerable<string> GetCaptureEnqueueStoredProcLines(HookedTable table)
        {
            var result = new List<string>
                {
                    string.Format(@"
                    CREATE PROCEDURE {0} (
                        @objguid uniqueidentifier,
                        @typeid  numeric (20,0),
                        @ordinalno numeric (20,0),
                        @revseqno numeric (20,0),
                        @revtime datetime2,
                        @body nvarchar(max),
                        @processtype char(1),
                        @revoper char(1),
                        @revtablerow numeric (20,0),
                        @queueentryid numeric (20,0) OUTPUT
                        )
                        AS 
                        BEGIN 
                            SET NOCOUNT ON;
                            set @queueentryid = null;
                            declare @distRecordId numeric (20,0);
                            BEGIN TRAN T1;
                                insert into rev_distr_records ([o_revseqno], [o_ordinalno], [o_objtypeid], [o_objguid], [o_body])
                                    (select @revseqno, @ordinalno, @typeid, @objguid, @body
                                        where not exists (select null from [rev_distr_records] with (TABLOCKX) where [o_ordinalno] = @ordinalno and [o_objguid] = @objguid))
                                IF @@ROWCOUNT = 1
                                BEGIN
                                    set @distRecordId = SCOPE_IDENTITY();

                                    insert into rev_distr_queue ([o_processtype], [o_distrrecid], [o_revoper], [o_revseqno], [o_revtime], [o_ordinalno], [o_sourcerecord])
                                        values (@processtype, @distRecordId, @revoper, @revseqno, @revtime, @ordinalno, 0);

                                    set @queueentryid = SCOPE_IDENTITY();", GetCaptureEnqueueProcedureName(table.Name)),
                    table.MissingTable ? "" : string.Format(@"
                                    delete from {0}_rev where o_revid=@revtablerow;", table.Name),
                    @"
                                END
                            COMMIT TRAN T1
                        END;"
                };

            return result;
        }
        #endregion

        #region OVERRIDES

        /// <summary>
        /// Reads column definitions from INFORMATION_SCHEMA.Columns by table name and rebuilds a
        /// type string for each; GetRevTableCreateScripts copies these into the rev table. An empty
        /// result, such as a name that matches no table, throws instead of returning an empty list.
        /// </summary>
        public override IList<DbColumnInfo> GetTableColumns(IScopedConnection connection, string tableName)
        {
            var results = new List<DbColumnInfo>();
            this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () =>
            {
                ScopedCommand.Process(connection, cmd =>
                {
                    cmd.CommandText = @"
                SELECT  COLUMN_NAME, 
                        DATA_TYPE, 
                        CHARACTER_MAXIMUM_LENGTH, 
                        NUMERIC_PRECISION, 
                        NUMERIC_PRECISION_RADIX, 
                        NUMERIC_SCALE, 
                        DATETIME_PRECISION, 
                        IS_NULLABLE 
                FROM INFORMATION_SCHEMA.Columns WHERE TABLE_NAME = @tableName";
                    var tableNameParam = cmd.CreateParameter();
                    tableNameParam.ParameterName = "@tableName";
                    tableNameParam.DbType = DbType.String;
                    tableNameParam.Value = (object)tableName ?? DBNull.Value;
                    cmd.Parameters.Add(tableNameParam);
                    using (var reader = cmd.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            var name = reader.GetString(0);
                            var dataType = reader.GetString(1);
                            var sb = new StringBuilder();
                            sb.Append(dataType);
                            // Character length -1 means max: nvarchar with -1 becomes nvarchar
                            // (max), and varchar with 50 becomes varchar (50).
                            if (!reader.IsDBNull(2))
                            {
                                var maxLength = reader.GetInt32(2);
                                if (maxLength == -1)
                                {
                                    sb.Append(" (max)");
                                }
                                else
                                {
                                    sb.AppendFormat(" ({0})", maxLength);
                                }
                            }
                            else
                            {
                                if (dataType.Equals("numeric", StringComparison.InvariantCultureIgnoreCase)
                                    || dataType.Equals("decimal", StringComparison.InvariantCultureIgnoreCase))
                                {
                                    // Precision is read as a byte because INFORMATION_SCHEMA
                                    // reports it as tinyint. Precision 20 with scale 0 gives
                                    // numeric (20,0).
                                    sb.AppendFormat(" ({0},{1})", reader.GetByte(3), reader.GetInt32(5));
                                }
                                else if (dataType.Equals("datetime2", StringComparison.InvariantCultureIgnoreCase))
                                {
                                    if (reader.IsDBNull(6))
                                    {
                                        sb.AppendFormat(" ({0})", reader.GetInt32(6));
                                    }
                                }
                            }
                            // IS_NULLABLE holds YES or NO.
                            var isNullable = reader.GetString(7).Equals("YES", StringComparison.InvariantCultureIgnoreCase);

                            results.Add(new DbColumnInfo
                            {
                                Name = name,
                                DataType = sb.ToString(),
                                IsNullable = isNullable
                            });
                        }
                    }
                });
            });
            if (results.Count < 1)
            {
                throw new Exception(string.Format("Cannot get columns for table {0}", tableName));
            }
            return results;
        }

        /// <summary>
        /// The rev table is created by a single statement joined from GetRevTableCreateScripts.
        /// </summary>
        protected override DbObject GetSatelliteRevTable(HookedTable table, ICollection<DbColumnInfo> columns)
        {
            var name = GetRevTableName(table.Name);
            var table_expr = string.Join("\n", GetRevTableCreateScripts(table, columns));
            return DbSqlServerObject.Define(name, table_expr);
        }

        /// <summary>
        /// No separate type objects are needed on SQL Server, so the list is empty.
        /// </summary>
        protected override IList<DbObject> GetSatelliteRevTypes(HookedTable table, ICollection<DbColumnInfo> columns)
        {
            return new List<DbObject>();
        }

        /// <summary>
        /// Creates one trigger per flag in NeededTriggers, in insert, update, delete order. Only
        /// the delete trigger reads previous values.
        /// </summary>
        protected override IList<DbObject> GetSatelliteTriggers(HookedTable table, ICollection<DbColumnInfo> columns)
        {
            var results = new List<DbObject>();

            var needed = table.NeededTriggers;
            var cols = columns.Select(c => c.Name).ToList();
            Func<TriggerType, bool, DbObject> makeTrigger = (type, previousVal) => DbSqlServerObject.DefineTrigger(GetTriggerName(table.Name, type), 
                string.Join("\n", GetTriggerLines(table, type, previousVal, cols).ToList()));

            if (needed.HasFlag(RequiredTriggers.OnInsert))
            {
                results.Add(makeTrigger(TriggerType.Instert, false));
            }

            if (needed.HasFlag(RequiredTriggers.OnUpdate))
            {
                results.Add(makeTrigger(TriggerType.Update, false));
            }

            if (needed.HasFlag(RequiredTriggers.OnDelete))
            {
                results.Add(makeTrigger(TriggerType.Delete, true));
            }

            return results;
        }

        protected override DbObject GetSatelliteSnapshotStoredProc(HookedTable table, ICollection<DbColumnInfo> columns)
        {
            var proc_expr = string.Join("\n", GetSnapshotStoredProcLines(table, columns));
            return DbSqlServerObject.DefinePrcedure(GetSnapProcedureName(table.Name), proc_expr);
        }

        /// <summary>
        /// The enqueue procedure body does not depend on the column list.
        /// </summary>
        protected override DbObject GetSatelliteCaptureEnqueueStoredProc(HookedTable table, ICollection<DbColumnInfo> columns)
        {
            var proc_expr = string.Join("\n", GetCaptureEnqueueStoredProcLines(table));
            return DbSqlServerObject.DefinePrcedure(GetCaptureEnqueueProcedureName(table.Name), proc_expr);
        }

        /// <summary>
        /// The rev table holds the o_revoper letter, an o_revid identity primary key starting at 1,
        /// an o_revseqno rowversion the server sets on every write and o_revtime. Each source
        /// column follows with its type and nullability. For example, table T with column a int NOT
        /// NULL ends with a int NOT NULL, CONSTRAINT T_REV_PK PRIMARY KEY (o_revid).
        /// </summary>
        private IEnumerable<string> GetRevTableCreateScripts(HookedTable table, IEnumerable<DbColumnInfo> columns)
        {
            var sb = new StringBuilder();
            sb.AppendFormat("create table [{0}] (\n", GetRevTableName(table.Name));
            sb.Append("\t[o_revoper] [char](1) NOT NULL,\n");
            sb.Append("\t[o_revid] [numeric](20,0) IDENTITY(1,1) NOT NULL,\n");
            sb.Append("\t[o_revseqno] rowversion,\n");
            sb.Append("\t[o_revtime] [datetime2] NOT NULL");
            foreach (var col in columns)
            {
                sb.AppendFormat(",\n\t{0} {1} {2}", col.Name, col.DataType, col.IsNullable ? "NULL" : "NOT NULL");
            }
            sb.AppendFormat(",\nCONSTRAINT {0}_REV_PK PRIMARY KEY (o_revid)", table.Name);
            sb.Append("\n);");

            return (new[] { sb.ToString() });
        }
        #endregion

        /// <summary>
        /// Sets the variable to a default, then flips it if the dbo table exists. With NotExists it
        /// ends N when the table is absent and Y when present; with any other check type the
        /// letters are reversed.
        /// </summary>
        private string GetSingleTableVerificationScript(string tableName, string parameterName, CheckType checkType)
        {
            return string.Format(@"set {1} = '{2}';
                                          if exists (select null from sys.tables where object_id = object_id(N'[dbo].[{0}]'))
                                            set {1} = '{3}';", tableName, parameterName, checkType == CheckType.NotExists ? "N" : "Y", checkType == CheckType.NotExists ? "Y" : "N");
        }

        /// <summary>
        /// Same pattern as the table check, against sys.triggers.
        /// </summary>
        public string GetSingleTriggerVerificationScript(string triggerName, string parameterName, CheckType checkType)
        {
            return string.Format(@"set {1} = '{2}';
                                          if exists (select null from sys.triggers where object_id = object_id(N'[dbo].[{0}]'))
                                            set {1} = '{3}';", triggerName, parameterName, checkType == CheckType.NotExists ? "N" : "Y", checkType == CheckType.NotExists ? "Y" : "N");
        }

        /// <summary>
        /// Same pattern, against sys.procedures.
        /// </summary>
        public string GetSingleProcedureVerificationScript(string procName, string parameterName, CheckType checkType)
        {
            return string.Format(@"set {1} = '{2}';
                                          if exists (select null from sys.procedures where object_id = object_id(N'[dbo].[{0}]'))
                                            set {1} = '{3}';", procName, parameterName, checkType == CheckType.NotExists ? "N" : "Y", checkType == CheckType.NotExists ? "Y" : "N");
        }
    }
}
