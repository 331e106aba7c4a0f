using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using System.Globalization;
using System.Reflection;
using System.Text;
using System.Data;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts;
using Oracle.ManagedDataAccess.Client;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils
{
   /// <summary>
   /// The schema wisdom for oracle.
   /// </summary>
   internal class SchemaWisdomForOracle : SchemaWisdomAbc
   {
      /// <summary>
      /// Gets the type of the XML data.
      /// </summary>
      /// <returns>
      /// XML data type name.
      /// </returns>
      public override string GetXmlDataType()
      {
         return "CLOB";
      }

      /// <summary>
      /// Gets the parameter prefix.
      /// </summary>
      /// <value>
      /// The parameter prefix.
      /// </value>
      public override string ParamPrefix
      {
         get { return ":"; }
      }

      /// <summary>
      /// Gets the variable prefix.
      /// </summary>
      /// <value>
      /// The variable prefix.
      /// </value>
      public override string VarPrefix
      {
         get { return ""; }
      }

      /// <summary>
      /// Called when a script from <see cref="GetTableDropScript"/> or <see cref="GetSatelliteScripts"/> is about to execute.
      /// </summary>
      /// <param name="statement">The statement.</param>
      /// <returns>
      /// Modified statement.
      /// </returns>
      public override string FinalProcessStatement(string statement)
      {
         // oracle sqlcmd does not accept \r
         return statement.Replace("\r", "");
      }

      /// <summary>
      /// Gets a code-snippet that will drop the following object(s), but only if they exist (if they don't - fail silently).
      /// </summary>
      /// <param name="objectType">The type of the object.</param>
      /// <param name="objectName">The object name.</param>
      /// <returns>
      /// A code snippet.
      /// </returns>
      public override string GetObjectDropIfExistsStatement(DbObjectType objectType, string objectName)
      {
         switch (objectType)
         {
            case DbObjectType.Table:
               return GetDropTableIfExistsScript(objectName);
            case DbObjectType.Package:
               return GetDropPackageIfExistsScript(objectName);
            case DbObjectType.Procedure:
               return GetDropProcedureIfExistsScript(objectName);
            case DbObjectType.Sequence:
               return GetDropSequenceIfExistsScript(objectName);
            case DbObjectType.Trigger:
               return GetDropTriggerIfExistsScript(objectName);
            case DbObjectType.Type:
               return GetDropTypeIfExistsScript(objectName);
            default:
               throw new NotImplementedException();
         }
      }
      /// <summary>
      /// Gets a code-snippet that checks whether the following object(s) exist.
      /// </summary>
      /// <param name="objectType">The type of the object.</param>
      /// <param name="objectName">The object name.</param>
      /// <param name="parameterName">The name of the parameter that will be set to 'true'/'false' when the code-snippet is executed.</param>
      /// <param name="checkType">If this is set to <see cref="CheckType.NotExists"/> than the parameter's value will be the negation of checking if the object exists.</param>
      /// <returns>
      /// A code snippet.
      /// </returns>
      public override string GetObjectVerificationScript(DbObjectType objectType, string objectName, string parameterName, CheckType checkType)
      {
         switch (objectType)
         {
            case DbObjectType.Table:
               return GetSingleTableVerificationScript(objectName, parameterName, checkType);
            case DbObjectType.Package:
               return GetSinglePackageVerificationScript(objectName, parameterName, checkType);
            case DbObjectType.Sequence:
               return GetSingleSequenceVerificationScript(objectName, parameterName, checkType);
            case DbObjectType.Type:
               return GetSingleTypeVerificationScript(objectName, parameterName, checkType);
            case DbObjectType.Procedure:
               return GetSingleProcedureVerificationScript(objectName, parameterName, checkType);
            case DbObjectType.Trigger:
               return GetSingleTriggerVerificationScript(objectName, parameterName, checkType);
            default:
               throw new NotImplementedException();
         }
      }

      /// <summary>
      /// Fix the parameter binding options for the command (in sql-server it should be '@xxx', oracle has other options).
      /// </summary>
      /// <param name="cmd">The DB command.</param>
      public override void FixParameterBinding(DbCommand cmd)
      {
         ((OracleCommand)cmd).BindByName = true;
      }

      /// <summary>
      /// Adds an out parameter to the <see cref="DbCommand"/> that will be mapped to a return cursor.
      /// </summary>
      /// <param name="cmd">The command.</param>
      public override void AddCursorParam(DbCommand cmd)
      {
         OracleParameter param = (OracleParameter)cmd.CreateParameter();
         param.Direction = ParameterDirection.Output;
         param.ParameterName = cmd.CommandType == CommandType.StoredProcedure ? "ret_cursor" : ":ret_cursor";
         param.OracleDbType = OracleDbType.RefCursor;
         cmd.Parameters.Add(param);

      }

      /// <summary>
      /// Fills the parameter information from a value. Due to misreading the value types (to String, or Int64) by the provider, we need to specifiy the data here.
      /// </summary>
      /// <param name="param">The parameter.</param>
      /// <param name="value">The value.</param>
      public override void FillParameterFromValue(DbParameter param, object value)
      {
         if (value is Guid)
         {
            param.DbType = System.Data.DbType.Binary;
            param.Value = ((Guid)value).ToByteArray();
         }
         else if (value is int)
         {
            param.DbType = System.Data.DbType.Decimal;
            param.Value = new decimal((int)value);
         }
         else if (value is long)
         {
            param.DbType = System.Data.DbType.Decimal;
            param.Value = new decimal((long)value);
         }
         else if (value is uint)
         {
            param.DbType = System.Data.DbType.Decimal;
            param.Value = new decimal((uint)value);
         }
         else if (value is ulong)
         {
            param.DbType = System.Data.DbType.Decimal;
            param.Value = new decimal((ulong)value);
         }
         else if (value is DateTime)
         {
            param.DbType = System.Data.DbType.DateTime;
            param.Value = value;
         }
         else if (value is string)
         {
            // Check if, by any chance, this value is a DateTime object that was cast into a string, in a specific format:
            DateTime tmpDateVal;
            if (DateTime.TryParseExact(value as string, "yyyy-MM-dd HH:mm:ss.fff",
                CultureInfo.InvariantCulture, DateTimeStyles.None,
                out tmpDateVal))
            {
               param.DbType = System.Data.DbType.DateTime;
               param.Value = tmpDateVal;
            }
            else
            {
               param.DbType = System.Data.DbType.String;
               param.Value = value;
            }
         }
         else
         {
            param.Value = value;
         }
      }

      /// <summary>
      /// Gets the name of the table that was created as a mirror of the original table (to contain changes).
      /// </summary>
      /// <param name="table">The table.</param>
      /// <returns>
      /// The name of the satellite table.
      /// </returns>
      public override string GetRevTableName(string table)
      {
         return string.Format("{0}_rev", table);
      }

      /// <summary>
      /// Gets the names of the two types that were created for this table inventory.
      /// </summary>
      /// <param name="table">The table.</param>
      /// <returns></returns>
      public IEnumerable<string> GetRevTypeNames(string table)
      {
         // To support the > 255 char limit, use 'shorter' names:
         return new[] {string.Format("{0}_r_t", table), // row-type
                       string.Format("{0}_rtt", table)}; // row-type-table
      }

      /// <summary>
      /// Gets the part of the 'satellite' trigger that reflects its type.
      /// </summary>
      /// <param name="type">The trigger type.</param>
      /// <returns>
      /// A string.
      /// </returns>
      /// <exception cref="KeyNotFoundException"></exception>
      public static string GetTriggerNameSuffix(TriggerType type)
      {
         switch (type)
         {
            case TriggerType.Instert:
               return "i";
            case TriggerType.Update:
               return "u";
            case TriggerType.Delete:
               return "d";
            case TriggerType.PreStatement:
               return "b"; // before
            case TriggerType.PostStatement:
               return "e"; // end
            default:
               throw new KeyNotFoundException();
         }
      }

      /// <summary>
      /// Gets the name of a trigger that was created for the table in a specific operation mode.
      /// </summary>
      /// <param name="table">The table.</param>
      /// <param name="type">The trigger type (for which statement will this trigger fire).</param>
      /// <returns>
      /// The name of the trigger.
      /// </returns>
      public override string GetTriggerName(string table, TriggerType type)
      {
         return string.Format("{0}_rt{1}", table, GetTriggerNameSuffix(type));
      }

      /// <summary>
      /// Gets the name of the snap procedure.
      /// </summary>
      /// <param name="table">The table.</param>
      /// <returns>
      /// The name of the snap procedure.
      /// </returns>
      public override string GetSnapProcedureName(string table)
      {
         return string.Format("{0}_rsp", table);
      }

      /// <summary>
      /// Gets the name of the stored procedure that will be used to commit a transaction of add all needed work to the 'distributive' tables.
      /// </summary>
      /// <param name="table">The table.</param>
      /// <returns>
      /// The name of the stored procedure.
      /// </returns>
      public override string GetCaptureEnqueueProcedureName(string table)
      {
         return string.Format("{0}_rep", table.Replace("%", ""));
      }

      #region scripts


      // Get a code-snippet that will drop the given trigger, but only if it exists.

      /// <summary>
      /// Gets the drop trigger if exists script.
      /// </summary>
      /// <param name="triggerName">Name of the trigger.</param>
      /// <returns>
      /// The script.
      /// </returns>
      private string GetDropTriggerIfExistsScript(string triggerName)
      {
         return string.Format(
@"BEGIN
                           EXECUTE IMMEDIATE 'DROP TRIGGER {0}';
                        EXCEPTION
                           WHEN OTHERS THEN
                              IF SQLCODE != -4080 THEN
                                 RAISE;
                              END IF;
                        END;", triggerName).Replace("\r", " ");
      }

      // Get a code-snippet that will drop the given procedure, but only if it exists.

      /// <summary>
      /// Gets the drop procedure if exists script.
      /// </summary>
      /// <param name="procName">Name of the procedure.</param>
      /// <returns>
      /// The script.
      /// </returns>
      private string GetDropProcedureIfExistsScript(string procName)
      {
         return string.Format(
@"BEGIN
                        BEGIN
                           EXECUTE IMMEDIATE 'DROP PROCEDURE {0}';
                        EXCEPTION
                           WHEN OTHERS THEN
                              IF SQLCODE != -4043 THEN
                                 RAISE;
                              END IF;
                        END;
                        END;", procName).Replace("\r", " ");
      }

      /// <summary>
      /// Gets the drop package if exists script.
      /// </summary>
      /// <param name="packageName">Name of the package.</param>
      /// <returns>
      /// The script.
      /// </returns>
      protected string GetDropPackageIfExistsScript(string packageName)
      {
         return string.Format(
@"BEGIN
                           EXECUTE IMMEDIATE 'DROP PACKAGE {0}';
                        EXCEPTION
                           WHEN OTHERS THEN
                              IF SQLCODE != -4043 THEN
                                 RAISE;
                              END IF;
                        END;", packageName).Replace("\r", " ");
      }

      /// <summary>
      /// Gets the drop Sequence if exists script.
      /// </summary>
      /// <param name="packageName">Name of the Sequence.</param>
      /// <returns>
      /// The script.
      /// </returns>
      protected string GetDropSequenceIfExistsScript(string packageName)
      {
         return string.Format(
              @"BEGIN
                           EXECUTE IMMEDIATE 'DROP SEQUENCE {0}';
                        EXCEPTION
                           WHEN OTHERS THEN
                              IF SQLCODE != -2289 THEN
                                 RAISE;
                              END IF;
                        END;", packageName).Replace("\r", " ");
      }

      /// <summary>
      /// Gets the drop table if exists script.
      /// </summary>
      /// <param name="tableName">Name of the table.</param>
      /// <returns>
      /// The script.
      /// </returns>
      private string GetDropTableIfExistsScript(string tableName)
      {
         return string.Format(
@"BEGIN
                           EXECUTE IMMEDIATE 'DROP TABLE {0}';
                        EXCEPTION
                           WHEN OTHERS THEN
                              IF SQLCODE != -942 THEN
                                 RAISE;
                              END IF;
                        END;", tableName).Replace("\r", " ");
      }

      /// <summary>
      /// Gets the drop type if exists script.
      /// </summary>
      /// <param name="typeName">Name of the type.</param>
      /// <returns>
      /// The script.
      /// </returns>
      private string GetDropTypeIfExistsScript(string typeName)
      {
         return string.Format(
@"BEGIN
                           EXECUTE IMMEDIATE 'DROP TYPE {0}';
                        EXCEPTION
                           WHEN OTHERS THEN
                              IF SQLCODE != -4043 THEN
                                 RAISE;
                              END IF;
                        END;", typeName).Replace("\r", " ");
      }


      #endregion

      #region create snap scripts

      /// <summary>
      /// Gets the snap trigger lines.
      /// </summary>
      /// <param name="table">The table.</param>
      /// <param name="operation">The operation.</param>
      /// <param name="columns">The columns.</param>
      /// <returns>
      /// Script lines.
      /// </returns>
      /// <exception cref="System.NotSupportedException">
      /// dynamic triggers only support delete operation
      /// </exception>
      private IEnumerable<string> GetDataFillLines(HookedTable table, char operation, ICollection<string> columns)
      {
         if (table.IsDynamic && operation != 'D') // dynamic triggers only support delete operation
            throw new NotSupportedException();

         List<string> lines = new List<string>();

         if (table.IsDynamic)
         {
            // need to get the row + essential cols into one object
            var ec = table.EssentialCols.Where(ec1 => table.IdCols.All(ic => !String.Equals(ec1, ic, StringComparison.InvariantCultureIgnoreCase))).ToList();
            if (ec.Count > 0)
            {
               string elems = string.Join(",", ec.Select(c => string.Format(":r.{0} {0}", c)));
               lines.Add(string.Format("\tOPEN onerow FOR SELECT {0} FROM DUAL;", elems));
               lines.Add("\txml := rev_record_package.to_xml (onerow);");
               lines.Add("\tCLOSE onerow;");
            }
            else
               lines.Add("\txml := N'<r/>';");
         }

         lines.Add(string.Format("INSERT INTO {0} (O_REVTIME, O_REVOPER, O_REVID, O_REVSEQNO,", GetRevTableName(table.Name)));
         lines.Add(string.Format("\t{0})", string.Join(",", columns)));

         lines.Add("SELECT ");
         lines.Add("\tSYSTIMESTAMP AT TIME ZONE 'UTC',");
         lines.Add(string.Format("\t'{0}',", operation));
         lines.Add("\trev_capute_id_seq.NEXTVAL,");
         lines.Add("\trev_record_package.get_next_rev(),");
         if (table.IsDynamic)
         {
            lines.Add("\txml,");
            lines.AddRange(table.IdCols.Select((c, i) => string.Format("\t:r.{0}{1}", c, i < table.IdCols.Length - 1 ? "," : "")));
         }
         else
            lines.AddRange(columns.Select((c, i) => string.Format("\t:r.{0}{1}", c, i < columns.Count - 1 ? "," : "")));

         return lines;
      }

      /// <summary>
      /// Gets the trigger lines for a table.
      /// </summary>
      /// <param name="table">The table.</param>
      /// <param name="triggerType">The trigger type.</param>
      /// <param name="previousVal">if set to <c>true</c> [previous value].</param>
      /// <param name="columns">The columns.</param>
      /// <returns>
      /// Script lines.
      /// </returns>
      /// <exception cref="System.NotImplementedException">dynamic tables with multiple id columns are not implemented</exception>
      /// <exception cref="System.NotSupportedException">
      /// A statement-level trigger was requested for a table that is not dynamic.
      /// </exception>
      private IEnumerable<string> GetTriggerLines(HookedTable table, TriggerType triggerType, bool previousVal, ICollection<string> columns)
      {
         if (table.IsDynamic && table.IdCols.Length != 1)
            throw new NotImplementedException("dynamic tables with multiple id columns are not implemented");

         switch (triggerType)
         {
            case TriggerType.PreStatement:
               if (!table.IsDynamic)
                  throw new NotSupportedException();
               return new[] {
                                      string.Format("CREATE TRIGGER {0}", GetTriggerName(table.Name, triggerType)), 
                                      "BEFORE INSERT OR UPDATE",
                                      string.Format("ON {0}", table.Name), 
                                      "BEGIN", 
                                      string.Format("rev_record_package.clear('{0}');", table.Name), 
                                      "END;"
                                   };
            case TriggerType.PostStatement:
               if (!table.IsDynamic)
                  throw new NotSupportedException();

               // WARNING: it should contain exactly 1 unique index on 'O_REVID' column. Otherwise we get 2 triggers per transaction
               return new[] {
                                      string.Format("CREATE TRIGGER {0}", GetTriggerName(table.Name, triggerType)), 
                                      "AFTER INSERT OR UPDATE",
                                      string.Format("ON {0}", table.Name), 
                                      @"DECLARE
                    saved rev_record_package.type_env_data;
                    rec rev_record_package.type_rev_data;
                    onerow sys_refcursor;
                    xml CLOB;", 
                    string.Format(@"
                    BEGIN
                      saved := rev_record_package.getIds ('{0}');
                      IF saved.len IS NOT NULL THEN
                        FOR i IN 1 .. saved.len LOOP
                            rec := saved.id_table(i);
                            OPEN onerow FOR SELECT * FROM {0} WHERE ROWID = rec.row_id;
                            xml := rev_record_package.to_xml (onerow);
                            CLOSE onerow;
                            INSERT INTO {1} (O_REVOPER, O_REVID, O_REVSEQNO, O_REVTIME, O_XML, {2})
                                  VALUES (rec.oper, rev_capute_id_seq.NEXTVAL, rev_record_package.get_next_rev(), rec.time, xml, rec.id_val);
                        END LOOP;
                      END IF;
                    rev_record_package.clear('{0}');
                    END;", table.Name, GetRevTableName(table.Name), table.IdCols[0])
                                   };
         }

         string operation = triggerType == TriggerType.Delete ? "DELETE" : triggerType == TriggerType.Update ? "UPDATE" : triggerType == TriggerType.Instert ? "INSERT" : "?";

         List<string> lines = new List<string>();
         lines.AddRange(new[]
                           {
                              string.Format("CREATE TRIGGER {0}", GetTriggerName(table.Name, triggerType)), 
                              string.Format("AFTER {0}", operation), 
                              string.Format("ON {0}", table.Name), 
                              string.Format("REFERENCING {0} AS r", previousVal ? "OLD" : "NEW"), 
                              "FOR EACH ROW"
                           });

         if (table.IsDynamic && triggerType == TriggerType.Delete)
         {
            lines.Add("DECLARE");
            lines.Add("\t    onerow sys_refcursor;");
            lines.Add("\t    xml CLOB;");
         }

         lines.Add("BEGIN");
         if (table.IsDynamic && triggerType != TriggerType.Delete)
         {
            lines.Add(string.Format("rev_record_package.pushId ('{0}', :r.ROWID, SYS_EXTRACT_UTC(SYSTIMESTAMP), '{1}', :r.{2});", table.Name, operation[0], table.IdCols[0]));
            lines.Add("END;");
         }
         else
         {
            lines.AddRange(GetDataFillLines(table, operation[0], columns));
            lines.Add("FROM DUAL;");
            lines.Add("END;");
         }
         return lines;
      }

      /// <summary>
      /// Gets the snapshot stored procedure lines.
      /// </summary>
      /// <param name="table">The table.</param>
      /// <param name="columns">The columns.</param>
      /// <returns>
      /// Script lines.
      /// </returns>
      private IEnumerable<string> GetSnapshotStoredProcLines(HookedTable table, ICollection<DbColumnInfo> columns)
      {
         List<string> lines = new List<string>
                                 {
                                    string.Format("CREATE PROCEDURE {0} ({1}, sz NUMBER, ret_cursor OUT NOCOPY SYS_REFCURSOR)", GetSnapProcedureName(table.Name), 
                                       string.Join(",", table.IdColsForInventory.Select((c, i) => string.Format("id{0} {1}", i, c.IdType == IdType.Int32 ? "NUMBER" : c.IdType == IdType.DateTime ? "TIMESTAMP" : "CHAR"))))
                                 };

         var typeNames = GetRevTypeNames(table.Name).ToList();
         string select =
            string.Format(@"
                AS
                    ret_records {1};
                BEGIN
                    SELECT
                    {0}('S', rev_capute_id_seq.NEXTVAL, rev_record_package.get_next_rev(), SYS_EXTRACT_UTC (SYSTIMESTAMP),
                        {2} )
                      BULK COLLECT INTO ret_records
                ", typeNames[0], typeNames[1], string.Join(",", columns.Select(c => string.Format("r.{0}", c.Name)).ToArray()));
         lines.Add(select);

         if (table.IsDynamic)
         {
            select = string.Join(","
                                 , new[] {string.Format("FROM (SELECT rev_record_package.to_xml(CURSOR(SELECT * FROM {0} r2 WHERE r2.ROWID = r.ROWID)) o_xml", table.Name)}
                                      .Concat(columns.Where(c => c.Name != "o_xml").Select(c => string.Format("r.{0}", c.Name)).ToArray()));
            lines.Add(select);
         }
         var partLines = MakeSnapshotStoredProcFromPart(table.Name, table.IdColsForInventory);
         lines.AddRange(partLines.GetRange(0, partLines.Count - 1));

         if (table.IsDynamic)
            lines.Add(") r");

         lines.Add(";");

         select =
   string.Format(@"
                    INSERT INTO {3} 
                      (o_revoper, o_revid, o_revseqno, o_revtime,
                       {2})
                    (SELECT r.o_revoper, r.o_revid, r.o_revseqno, r.o_revtime,
                        {1}
                    FROM table(cast (ret_records as {0})) r);

                    open ret_cursor for select * from table(cast (ret_records as {0})) r {4}
                END;
                ", typeNames[1], string.Join(",", columns.Select(c => string.Format("r.{0}", c.Name)).ToArray()), string.Join(",", columns.Select(c => string.Format("{0}", c.Name)).ToArray()), GetRevTableName(table.Name)
                 , partLines.Last());
         lines.Add(select);

         return lines;
      }

      /// <summary>
      /// Gets the capture enqueue stored proc lines.
      /// </summary>
      /// <param name="table">The table.</param>
      /// <returns>
      /// Script lines.
      /// </returns>
      private IEnumerable<string> GetCaptureEnqueueStoredProcLines(HookedTable table)
      {
         List<string> lines = new List<string>{
                        string.Format(@"
                    CREATE PROCEDURE {0} (
                        objguid RAW,
                        typeid  NUMBER,
                        ordinalno NUMBER,
                        revseqno NUMBER,
                        revtime TIMESTAMP,
                        body NCLOB,
                        processtype CHAR,
                        revoper CHAR,
                        revtablerow NUMBER,
                        queueentryid OUT NUMBER
                        )
                        AS 
                            distRecordId numeric (20,0);
                        BEGIN 
                            queueentryid := null;

                            insert into rev_distr_records (o_distrrecid, o_revseqno, o_ordinalno, o_objtypeid, o_objguid, o_body)
                                (select rev_object_id_seq.NextVal, revseqno, ordinalno, typeid, objguid, body
                                    from dual
                                    where not exists (select null from rev_distr_records where o_ordinalno = ordinalno and o_objguid = objguid));
                            IF sql%rowcount = 1 THEN
                                SELECT rev_object_id_seq.CurrVal into distRecordId FROM DUAL;

                                insert into rev_distr_queue (o_entryid, o_processtype, o_distrrecid, o_revoper, o_revseqno, o_revtime, o_ordinalno, o_sourcerecord)
                                    values (rev_object_id_seq.NextVal, processtype, distRecordId, revoper, revseqno, revtime, ordinalno, 0);

                                SELECT rev_object_id_seq.CurrVal into queueentryid FROM DUAL;", GetCaptureEnqueueProcedureName(table.Name)),
                        table.MissingTable ? "" : string.Format(@"
                                delete from {0} where o_revid=revtablerow;", GetRevTableName(table.Name)), 
                        @"
                            END IF;
                        END;"
                     };
         return lines;
      }
      #endregion

      #region create table scripts

      /// <summary>
      /// Gets the table columns.
      /// </summary>
      /// <param name="connection">The connection.</param>
      /// <param name="tableName">Name of the table.</param>
      /// <returns>A list of columns.</returns>
      /// <exception cref="System.Exception">Cannot get columns for table {0}</exception>
      public override IList<DbColumnInfo> GetTableColumns(IScopedConnection connection, string tableName)
      {
         List<DbColumnInfo> results = new List<DbColumnInfo>();

         this.InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () =>
                                                                                     {
                                                                                        ScopedCommand.Process(connection, cmd =>
                                                                                                                                 {
                                                                                                                                    cmd.CommandText = @"
                SELECT  COLUMN_NAME, 
                        DATA_TYPE, 
                        CHAR_COL_DECL_LENGTH, 
                        DATA_PRECISION, 
                        DATA_LENGTH, 
                        DATA_SCALE, 
                        NULLABLE 
                FROM USER_TAB_COLUMNS WHERE TABLE_NAME = UPPER(:tableName)
                ORDER BY COLUMN_NAME";
                                                                                                                                    DbParameter tableNameParam = cmd.CreateParameter();
                                                                                                                                    tableNameParam.ParameterName = "tableName";
                                                                                                                                    tableNameParam.DbType = System.Data.DbType.String;
                                                                                                                                    tableNameParam.Value = (object)tableName ?? DBNull.Value;
                                                                                                                                    cmd.Parameters.Add(tableNameParam);

                                                                                                                                    using (var reader = cmd.ExecuteReader())
                                                                                                                                    {
                                                                                                                                       while (reader.Read())
                                                                                                                                       {
                                                                                                                                          string col_name = reader.GetString(0);
                                                                                                                                          string data_type = reader.GetString(1);

                                                                                                                                          StringBuilder colDeclList = new StringBuilder();
                                                                                                                                          colDeclList.Append(data_type);

                                                                                                                                          if (!reader.IsDBNull(2))
                                                                                                                                          {
                                                                                                                                             //These columns (char_length type) have the value in char_length field
                                                                                                                                             int maximumLength = (int)reader.GetDecimal(2);
                                                                                                                                             if (maximumLength == -1)
                                                                                                                                                colDeclList.Append("(max)");
                                                                                                                                             else
                                                                                                                                                colDeclList.AppendFormat("({0})", maximumLength);
                                                                                                                                          }

                                                                                                                                          else if (data_type.Equals("raw", StringComparison.InvariantCultureIgnoreCase))
                                                                                                                                          {
                                                                                                                                             // Raw type has a length in 'bytes', not in a sql-oriented 'char'.
                                                                                                                                             // thus we take this size and replace it in here:
                                                                                                                                             // See: http://stackoverflow.com/questions/10797358/convert-binary-datatype-into-largest-possible-and-most-efficient-diff-datatype
                                                                                                                                             int rawMaxLength = (int)reader.GetDecimal(4);
                                                                                                                                             colDeclList.AppendFormat("({0})", rawMaxLength);
                                                                                                                                          }

                                                                                                                                          else if (data_type.Equals("numeric", StringComparison.InvariantCultureIgnoreCase) ||
                                                                                                                                                     data_type.Equals("decimal", StringComparison.InvariantCultureIgnoreCase) ||
                                                                                                                                                   data_type.Equals("number", StringComparison.InvariantCultureIgnoreCase))
                                                                                                                                          {
                                                                                                                                             // Numerical values needs PRECISION and SCALE
                                                                                                                                             if (!reader.IsDBNull(3) && !reader.IsDBNull(5))
                                                                                                                                             {
                                                                                                                                                int precision = (int)reader.GetDecimal(3);
                                                                                                                                                int scale = (int)reader.GetDecimal(5);
                                                                                                                                                colDeclList.AppendFormat("({0},{1})", precision, scale);
                                                                                                                                             }
                                                                                                                                          }

                                                                                                                                          bool isNullable = reader.GetString(6).Equals("Y", StringComparison.InvariantCultureIgnoreCase);
                                                                                                                                          results.Add(new DbColumnInfo
                                                                                                                                                         {
                                                                                                                                                            Name = col_name,
                                                                                                                                                            DataType = colDeclList.ToString(),
                                                                                                                                                            IsNullable = isNullable
                                                                                                                                                         });
                                                                                                                                       }
                                                                                                                                    }
                                                                                                                                 });
                                                                                     });

         if (results.Count < 1)
            throw new Exception(string.Format("Cannot get columns for table {0}", tableName));

         return results;
      }

      /// <summary>
      /// Gets the revType create scripts.
      /// </summary>
      /// <param name="table">The table.</param>
      /// <param name="columns">The columns.</param>
      /// <returns>
      ///  Script lines.
      /// </returns>
      private IEnumerable<string> GetRevType1CreateScripts(HookedTable table, IEnumerable<DbColumnInfo> columns)
      {
         List<string> typeNames = GetRevTypeNames(table.Name).ToList();
         StringBuilder revTableTypeDeclList = new StringBuilder();
         revTableTypeDeclList.AppendFormat("CREATE TYPE {0} AS OBJECT (\n", typeNames[0]);
         revTableTypeDeclList.Append("\to_revoper CHAR(1),\n");
         revTableTypeDeclList.Append("\to_revid NUMBER(20,0),\n");
         revTableTypeDeclList.Append("\to_revseqno NUMBER(20,0),\n");
         revTableTypeDeclList.Append("\to_revtime TIMESTAMP");

         // Iterate through the columns
         foreach (var column in columns)
         {
            revTableTypeDeclList.AppendFormat(",\n\t{0} {1}", column.Name, column.DataType);
         }

         revTableTypeDeclList.Append("\n)");

         return new[] { revTableTypeDeclList.ToString() };
      }

      /// <summary>
      /// Gets the revType2 create scripts.
      /// </summary>
      /// <param name="table">The table.</param>
      /// <returns>
      /// Script lines.
      /// </returns>
      private IEnumerable<string> GetRevType2CreateScripts(HookedTable table)
      {
         List<string> typeNames = GetRevTypeNames(table.Name).ToList();

         StringBuilder revTableType2DeclList = new StringBuilder();
         revTableType2DeclList.AppendFormat("CREATE TYPE {0} IS TABLE OF {1}", typeNames[1], typeNames[0]);

         return new[] { revTableType2DeclList.ToString() };
      }

      /// <summary>
      /// Gets the 'satellite' revision table. Information of all upload changes will be kept in this table (once upload succeeds, they are deleted).
      /// </summary>
      /// <param name="table">The table.</param>
      /// <param name="columns">The columns.</param>
      /// <returns>
      /// The object wrapping the code to create the revision table.
      /// </returns>
      protected override DbObject GetSatelliteRevTable(HookedTable table, ICollection<DbColumnInfo> columns)
      {
         string tableName = GetRevTableName(table.Name);
         string script = string.Join("\n", GetRevTableCreateScripts(table, columns));

         return DbOracleObject.Define(tableName, script);
      }

      /// <summary>
      /// Gets the 'satellite' row-type tables. They are used by this plugin as an auxiliary data structure, to manipulate data.
      /// </summary>
      /// <param name="table">The table.</param>
      /// <param name="columns">The columns.</param>
      /// <returns>
      /// The objects wrapping the code to create the row-types.
      /// </returns>
      protected override IList<DbObject> GetSatelliteRevTypes(HookedTable table, ICollection<DbColumnInfo> columns)
      {
         List<string> typeNames = GetRevTypeNames(table.Name).ToList();

         string revTableTypeScript = string.Join("\n", GetRevType1CreateScripts(table, columns));
         string revTableType2Script = string.Join("\n", GetRevType2CreateScripts(table));

         return new List<DbObject>
                   {
                      DbOracleObject.DefineType(typeNames[0], revTableTypeScript),
                      DbOracleObject.DefineType(typeNames[1], revTableType2Script)
                   };
      }

      /// <summary>
      /// Gets the 'satellite' triggers that were created in order to hook the original table and record all changes into the satellite tables.
      /// </summary>
      /// <param name="table">The table.</param>
      /// <param name="columns">The columns.</param>
      /// <returns>
      /// The objects wrapping the code to create the satellite table triggers.
      /// </returns>
      protected override IList<DbObject> GetSatelliteTriggers(HookedTable table, ICollection<DbColumnInfo> columns)
      {
         List<DbObject> lines = new List<DbObject>();
         var reqTr = table.NeededTriggers;
         var columnNames = columns.Select(c => c.Name).ToList();
         Func<TriggerType, bool, DbObject> GetTrigger =
           (type, previousVal) => DbOracleObject.DefineTrigger(GetTriggerName(table.Name, type), string.Join("\n", GetTriggerLines(table, type, previousVal, columnNames).ToList()));

         if (reqTr.HasFlag(RequiredTriggers.OnInsert))
            lines.Add(GetTrigger(TriggerType.Instert, false));

         if (reqTr.HasFlag(RequiredTriggers.OnUpdate))
            lines.Add(GetTrigger(TriggerType.Update, false));

         if (reqTr.HasFlag(RequiredTriggers.OnDelete))
            lines.Add(GetTrigger(TriggerType.Delete, true));

         // Dynamic tables will have additional before/after triggers
         if (table.IsDynamic)
         {
            if (reqTr.HasFlag(RequiredTriggers.OnInsert) || reqTr.HasFlag(RequiredTriggers.OnUpdate))
            {
               lines.Add(GetTrigger(TriggerType.PreStatement, false));
               lines.Add(GetTrigger(TriggerType.PostStatement, false));
            }
         }

         return lines;
      }

      /// <summary>
      /// Gets the 'satellite' snapshot stored procedure that is responsible for eye ball changes between a previously stored snapshot of the schema and the current state.
      /// </summary>
      /// <param name="table">The table.</param>
      /// <param name="columns">The columns.</param>
      /// <returns>
      /// The objects wrapping the code to create the satellite table snap stored-procedure.
      /// </returns>
      protected override DbObject GetSatelliteSnapshotStoredProc(HookedTable table, ICollection<DbColumnInfo> columns)
      {
         var partsLines = GetSnapshotStoredProcLines(table, columns);
         string snapStoredProcScript = string.Join("\n", partsLines);

         return DbOracleObject.DefinePrcedure(GetSnapProcedureName(table.Name), snapStoredProcScript);
      }

      /// <summary>
      /// Gets the 'satellite' capture-enqueue stored procedure that is responsible for transferring data from the satellite revision tables to the stage tables.
      /// </summary>
      /// <param name="table">The table.</param>
      /// <param name="columns">The columns.</param>
      /// <returns>
      /// The objects wrapping the code to create the satellite capture-enqueue stored-procedure.
      /// </returns>
      protected override DbObject GetSatelliteCaptureEnqueueStoredProc(HookedTable table, ICollection<DbColumnInfo> columns)
      {
         return DbOracleObject.DefinePrcedure(GetCaptureEnqueueProcedureName(table.Name), string.Join("\n", GetCaptureEnqueueStoredProcLines(table)));
      }

      /// <summary>
      /// Gets the rev table create scripts.
      /// </summary>
      /// <param name="table">The table.</param>
      /// <param name="columns">The columns.</param>
      /// <returns>
      /// Script lines.
      /// </returns>
      private IEnumerable<string> GetRevTableCreateScripts(HookedTable table, IEnumerable<DbColumnInfo> columns)
      {
         var revTableDeclList = new StringBuilder();
         revTableDeclList.AppendFormat("CREATE TABLE {0} (\n", GetRevTableName(table.Name));
         revTableDeclList.Append("\to_revoper CHAR(1) NOT NULL,\n");
         revTableDeclList.Append("\to_revid NUMBER(20,0) NOT NULL,\n");
         revTableDeclList.Append("\to_revseqno NUMBER(20,0) NOT NULL,\n");
         revTableDeclList.Append("\to_revtime TIMESTAMP NOT NULL");

         // Iterate through the columns
         foreach (var column in columns)
         {
            revTableDeclList.AppendFormat(",\n\t{0} {1} {2}", column.Name, column.DataType, column.IsNullable ? "NULL" : "NOT NULL");
         }

         revTableDeclList.AppendFormat(",\nCONSTRAINT {0}_REV_PK PRIMARY KEY (o_revid)", table.Name);
         revTableDeclList.Append("\n)");

         return new[] { revTableDeclList.ToString() };
      }

      /// <summary>
      /// Gets a code-snippet that checks whether this table exists.
      /// </summary>
      /// <param name="tableName">Name of the table.</param>
      /// <param name="parameterName">The parameter that will be assigned with 'true'/'false' when the snippet is executed.</param>
      /// <param name="checkType">If it is <see cref="CheckType.NotExists"/> than the argument will be assigned with the negation on checking if the object exists.</param>
      /// <returns>A code snippet.</returns>
      private string GetSingleTableVerificationScript(string tableName, string parameterName, CheckType checkType)
      {
         return string.Format("BEGIN SELECT CASE WHEN EXISTS (SELECT NULL FROM USER_TABLES WHERE TABLE_NAME = UPPER('{0}')) THEN '{2}' ELSE '{3}' END INTO {1} FROM DUAL; END;", tableName, parameterName, checkType == CheckType.Exists ? "Y" : "N", checkType == CheckType.Exists ? "N" : "Y");
      }

      /// <summary>
      /// Gets a code-snippet that checks whether this package exists.
      /// </summary>
      /// <param name="packageName">Name of the package.</param>
      /// <param name="parameterName">The parameter that will be assigned with 'true'/'false' when the snippet is executed.</param>
      /// <param name="checkType">If it is <see cref="CheckType.NotExists" /> than the argument will be assigned with the
      /// negation on checking if the object exists.</param>
      /// <returns>
      /// A code snippet.
      /// </returns>
      private string GetSinglePackageVerificationScript(string packageName, string parameterName, CheckType checkType)
      {
         return string.Format("BEGIN SELECT CASE WHEN EXISTS (SELECT NULL FROM USER_OBJECTS WHERE OBJECT_TYPE = 'PACKAGE' AND OBJECT_NAME = UPPER('{0}')) THEN '{2}' ELSE '{3}' END INTO {1} FROM DUAL; END;", packageName, parameterName, checkType == CheckType.Exists ? "Y" : "N", checkType == CheckType.Exists ? "N" : "Y");
      }

      /// <summary>
      /// Gets a code-snippet that checks whether this sequence exists.
      /// </summary>
      /// <param name="packageName">Name of the sequence.</param>
      /// <param name="parameterName">The parameter that will be assigned with 'true'/'false' when the snippet is executed.</param>
      /// <param name="checkType">If it is <see cref="CheckType.NotExists" /> than the argument will be assigned with the
      ///  negation on checking if the object exists.</param>
      /// <returns>
      /// A code snippet.
      /// </returns>
      private string GetSingleSequenceVerificationScript(string packageName, string parameterName, CheckType checkType)
      {
         return string.Format("BEGIN SELECT CASE WHEN EXISTS (SELECT NULL FROM USER_OBJECTS WHERE OBJECT_TYPE = 'SEQUENCE' AND OBJECT_NAME = UPPER('{0}')) THEN '{2}' ELSE '{3}' END INTO {1} FROM DUAL; END;", packageName, parameterName, checkType == CheckType.Exists ? "Y" : "N", checkType == CheckType.Exists ? "N" : "Y");
      }

      /// <summary>
      /// Gets a code-snippet that checks whether the given type name exists.
      /// </summary>
      /// <param name="packageName">Name of the type.</param>
      /// <param name="parameterName">The parameter that will be assigned with 'true'/'false' when the snippet is executed.</param>
      /// <param name="checkType">If it is <see cref="CheckType.NotExists" /> than the argument will be assigned with the
      ///  negation on checking if the object exists.</param>
      /// <returns>
      /// A code snippet.
      /// </returns>
      private string GetSingleTypeVerificationScript(string packageName, string parameterName, CheckType checkType)
      {
         return string.Format("BEGIN SELECT CASE WHEN EXISTS (SELECT NULL FROM USER_TYPES WHERE TYPE_NAME = UPPER('{0}')) THEN '{2}' ELSE '{3}' END INTO {1} FROM DUAL; END;", packageName, parameterName, checkType == CheckType.Exists ? "Y" : "N", checkType == CheckType.Exists ? "N" : "Y");
      }

      /// <summary>
      /// Gets a code-snippet that checks whether this procedure exists.
      /// </summary>
      /// <param name="procName">Name of the procedure.</param>
      /// <param name="parameterName">The parameter that will be assigned with 'true'/'false' when the snippet is executed.</param>
      /// <param name="checkType">If it is <see cref="CheckType.NotExists" /> than the argument will be assigned with the negation on checking if the object exists.</param>
      /// <returns>
      /// A code snippet.
      /// </returns>
      private string GetSingleProcedureVerificationScript(string procName, string parameterName, CheckType checkType)
      {
         return string.Format("BEGIN SELECT CASE WHEN EXISTS (SELECT NULL FROM USER_OBJECTS WHERE OBJECT_TYPE = 'PROCEDURE' AND OBJECT_NAME = UPPER('{0}')) THEN '{2}' ELSE '{3}' END INTO {1} FROM DUAL; END;", procName, parameterName, checkType == CheckType.Exists ? "Y" : "N", checkType == CheckType.Exists ? "N" : "Y");
      }

      /// <summary>
      /// Gets a code-snippet that checks whether this trigger exists.
      /// </summary>
      /// <param name="packageName">Name of the package.</param>
      /// <param name="parameterName">The parameter that will be assigned with 'true'/'false' when the snippet is executed.</param>
      /// <param name="checkType">If it is <see cref="CheckType.NotExists" /> than the argument will be assigned with the negation on checking if the object exists.</param>
      /// <returns>
      /// A code snippet.
      /// </returns>
      private string GetSingleTriggerVerificationScript(string packageName, string parameterName, CheckType checkType)
      {
         return string.Format("BEGIN SELECT CASE WHEN EXISTS (SELECT NULL FROM USER_TRIGGERS WHERE TRIGGER_NAME = UPPER('{0}')) THEN '{2}' ELSE '{3}' END INTO {1} FROM DUAL; END;", packageName, parameterName, checkType == CheckType.Exists ? "Y" : "N", checkType == CheckType.Exists ? "N" : "Y");
      }


      #endregion

   }
}
