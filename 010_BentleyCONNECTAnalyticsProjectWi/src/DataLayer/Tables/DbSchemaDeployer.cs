/*
 * Runs SQL scripts that verify, create or drop tables. Each verification script sets a string
 * output parameter, and a value of Y in any case counts as a pass. The Verify methods collect such
 * scripts from every source and report both whether all of them passed and whether any did.
 * ExecuteScriptList runs deploy scripts and skips a group when its guard check fails; the Create
 * and Drop methods feed it scripts from the sources.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Reflection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables
{
    public class DbSchemaDeployer
    { 
        public static bool ExecuteVerificationScriptList(IScopedConnection connection, IEnumerable<string> scripts, string parameterName, out bool someSuccess)
        {
            bool someSuccessLocal = false;
            // A lambda cannot use an out parameter, so the flag is set on a local and copied to
            // someSuccess afterwards. InvokeLoggingErrors is called on a null DbSchemaDeployer
            // value, so it is reached as an extension method.
            bool allSucess = default(DbSchemaDeployer).InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(),
                () =>
                {
                    return scripts.Select(text => ScopedCommand.Process(connection, cmd =>
                    {
                        cmd.CommandText = text;
                        var outParam = cmd.CreateParameter();
                        outParam.ParameterName = parameterName;
                        outParam.DbType = DbType.String;
                        outParam.Size = 10;
                        outParam.Direction = ParameterDirection.Output;
                        cmd.Parameters.Add(outParam);
                        cmd.ExecuteNonQuery();

                        // Only Y or y counts as a pass; any other value, a null, or a non-string
                        // value is a failure.
                        if (string.Equals(outParam.Value as string, "Y", StringComparison.InvariantCultureIgnoreCase))
                        {
                            someSuccessLocal = true;
                            return true;
                        }

                        return false;
                    })).ToList().All(oki => oki);
                });
            someSuccess = someSuccessLocal;
            return allSucess;
        }

        public static bool VerifyBaseTables(DatabaseType databaseType, IScopedConnection connection,
                IEnumerable<IDeployScriptSource> tableSources, out bool someSuccess)
        {
            ISchemaWisdom schemaWisdom = SchemaWisdomFactory.GetWisdom(databaseType);
            // The database type's schema wisdom decorates the parameter name. The same name goes
            // both to the script sources, which build scripts around it, and to the execution
            // step, so the two match.
            String paramName = schemaWisdom.DecorateParam("isvalid");
                bool someSuccessLocal = false;
            bool allok = default(DbSchemaDeployer).InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () =>
                {
                    var verificationScripts = tableSources.SelectMany(s => s.GetBaseTableVerificationScripts(connection, paramName)).ToList();
                    return ExecuteVerificationScriptList(connection, verificationScripts, paramName, out someSuccessLocal);
                });
            someSuccess = someSuccessLocal;
            return allok;
        }

        public static bool VerifyRevTables(DatabaseType databaseType, IScopedConnection connection,
           IEnumerable<IDeployScriptSource> tableSources, out bool someSuccess)
        {
            ISchemaWisdom schemaWisdom = SchemaWisdomFactory.GetWisdom(databaseType);
            String paramName = schemaWisdom.DecorateParam("isvalid");
            bool someSuccessLocal = false;
            bool allok = default(DbSchemaDeployer).InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () =>
                {
                    // Same as VerifyBaseTables, but gathers the scripts that verify the deployed
                    // revision tables.
                    var verificationScripts = tableSources.SelectMany(s => s.GetDeployedTableVerificationScripts(connection,paramName)).ToList();
                    return ExecuteVerificationScriptList(connection, verificationScripts, paramName, out someSuccessLocal);
                });
            someSuccess = someSuccessLocal;
            return allok;
        }


        public static void ExecuteScriptList(IScopedConnection connection, IEnumerable<ConditionalDeployScripts> scripts)
        {
            default(DbSchemaDeployer).InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () =>
            {
                foreach (ConditionalDeployScripts tableDeployScripts in scripts)
                {
                    // A group is guarded only when both its check script and its parameter are
                    // set; if either is null, its deploy scripts always run.
                    if (tableDeployScripts.CheckDeployIsNeededScript != null && tableDeployScripts.CheckDeployIsNeededParameter != null)
                    {
                        var script = new List<string> {tableDeployScripts.CheckDeployIsNeededScript}.ToList();
                        var  allok = ExecuteVerificationScriptList(connection, script, tableDeployScripts.CheckDeployIsNeededParameter,out bool someTrue);
                        // The check must report Y for the group to deploy; otherwise the whole
                        // group is skipped.
                        if (!allok)
                        {
                            continue;
                        }
                    }

                    foreach (String script in tableDeployScripts.DeployScripts)
                    {
                        // Each deploy script runs as its own command, in list order.
                        string text = script;
                        ScopedCommand.Process(connection, cmd =>
                        {
                            cmd.CommandText = text;
                            cmd.ExecuteNonQuery();
                        });
                    }
                }
            });
        }

        public static void DropRevTables(IScopedConnection connection, IEnumerable<IDeployScriptSource> tableSources)
        {
            default(DbSchemaDeployer).InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () =>
            {
                // All undeploy scripts are collected from every source before any of them runs.
                var tableDeployScriptsList =
                    tableSources.SelectMany(
                        s =>
                            s.GetUndeployScripts(
                                connection)).ToList();
                DbSchemaDeployer.ExecuteScriptList(connection, tableDeployScriptsList);
            });
        }

        public static void CreateRevTables(IScopedConnection connection, IEnumerable<IDeployScriptSource> tableSources)
        {
            default(DbSchemaDeployer).InvokeLoggingErrors(connection, MethodBase.GetCurrentMethod(), () =>
            {
                foreach (var source in tableSources)
                {
                    // Unlike DropRevTables, each source's deploy scripts are fetched and run
                    // before the next source is asked. A later source therefore builds its scripts
                    // after the earlier ones have been applied.
                    var tableDeployScriptsList =
                        source.GetDeployScripts(
                            connection).ToList();
                    DbSchemaDeployer.ExecuteScriptList(connection, tableDeployScriptsList);
                }
            });
        }
    }
}
