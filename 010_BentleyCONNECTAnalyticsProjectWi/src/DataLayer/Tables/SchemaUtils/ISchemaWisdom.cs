/*
 * Defines per-engine schema helpers for instrumenting tables. They name triggers, snapshot and
 * enqueue procedures and revision tables, and list the database objects an instrumented table
 * needs. They also produce verification and drop-if-exists statements, finalize SQL text, and
 * adjust command parameters and cursor output for the engine.
 */
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Data.SqlClient;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.DeployScripts;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Tables.SchemaUtils
{
    /// <summary>
    /// Regular is zero, so it means no flag bits set; StaysAfterUndeploy is the only bit.
    /// </summary>
    [Flags]
    enum DbObjectDeployFlags
    {
        Regular = 0x0,
        StaysAfterUndeploy = 0x1
    }

    enum DbObjectType
    {
        Table,
        Trigger,
        Procedure,
        Package,
        Sequence,
        Type,

        /// <summary>
        /// These two entries sit beside the schema object kinds so table fill and cleanup commands
        /// can be listed with the same type.
        /// </summary>
        TableFillOnDeployCmd,
        TableCleanupOnUndeployCmd
    }

    enum CheckType
    {
        Exists,
        NotExists
    }

    enum TriggerType
    {
        Instert,
        Update,
        Delete,
        PreStatement,
        PostStatement,
    }

    interface ISchemaWisdom
    {
        IList<DbColumnInfo> GetTableColumns(IScopedConnection connection, string tableName);

        string GetTriggerName(string table, TriggerType type);

        DeployScripts.DbObject[] GetObjectsForInstrumentedTable(IScopedConnection connection, HookedTable table,
                    bool forCreation);

        string GetSnapProcedureName(string table);

        string GetCaptureEnqueueProcedureName(string table);

        string GetRevTableName(string table);

        string DecorateParam(string param);

        string FinalProcessStatement(string statement);

        /// <summary>
        /// Array form of FinalProcessStatement for a sequence of statements.
        /// </summary>
        string[] FinalProcessStatements(IEnumerable<string> statements);

        /// <summary>
        /// checkType chooses whether the script tests for existence or for absence of the named
        /// object; parameterName is handed in by the caller.
        /// </summary>
        string GetObjectVerificationScript(DbObjectType objectType, string objectName, string parameterName, CheckType checkType);

        string GetObjectDropIfExistsStatement(DbObjectType objectType, string objectName);

        void FixParameterBinding(DbCommand cmd);

        /// <summary>
        /// Add a output cursor to the command object that will take the result of the next SQL
        /// execution followed by this method.
        /// </summary>
        void AddCursorParam(DbCommand cmd);

        void FillParameterFromValue(DbParameter param, object value);
    }
}
