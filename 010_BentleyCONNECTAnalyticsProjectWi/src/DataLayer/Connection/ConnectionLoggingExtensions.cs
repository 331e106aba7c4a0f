/*
 * Error-logging helpers that identify the database a connection points at. The overloads for
 * functions and for actions turn an IScopedConnection into a DataSource/Database label, then pass
 * it with the calling method to the general InvokeLoggingErrors overload on the same object.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Reflection;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection
{
    /// <summary>
    /// Logging extensions that enrich the pool info with connection details
    /// </summary>
    public static class ConnectionLoggingExtensions
    {
        public static string GetDbName(this IScopedConnection connection)
        {
            // For example, data source "srv" and database "pw" give "srv/pw". A connection without
            // a DbConnection is labelled with the literal "null" instead of being dereferenced.
            return connection.DbConnection != null ? string.Format("{0}/{1}", connection.DbConnection.DataSource, connection.DbConnection.Database) : "null";
        }

        public static TRet InvokeLoggingErrors<TRet, TObj>(this TObj obj, IScopedConnection connection, MethodBase method, Func<TRet> function) where TObj : class
        {
            return obj.InvokeLoggingErrors(method, connection.GetDbName(), function);
        }

        public static void InvokeLoggingErrors<TObj>(this TObj obj, IScopedConnection connection, MethodBase method, Action action) where TObj : class
        {
            obj.InvokeLoggingErrors(method, connection.GetDbName(), action);
        }
    }
}
