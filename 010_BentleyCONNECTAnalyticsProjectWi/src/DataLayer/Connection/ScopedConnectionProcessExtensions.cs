/*
 * Extension methods that let data-access code write connection.Process(...) instead of calling
 * ScopedCommand or ScopedTransaction itself. Each overload passes its arguments on unchanged and
 * returns what the target returns. The delegate's shape picks the target: a delegate taking a
 * DbCommand goes to ScopedCommand, and one taking the connection and a TransactionClosure goes to
 * ScopedTransaction.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection
{
    using System;
    using System.Data.Common;

    /// <summary>
    /// The connection.Process(...) form of <see cref="ScopedCommand.Process(IScopedConnection, Action{DbCommand})"/>
    /// and <see cref="ScopedTransaction"/>.Process that the data-access code calls.
    /// </summary>
    internal static class ScopedConnectionProcessExtensions
    {
        public static void Process(this IScopedConnection connection, Action<DbCommand> action)
        {
            ScopedCommand.Process(connection, action);
        }

        public static T Process<T>(this IScopedConnection connection, Func<DbCommand, T> function)
        {
            return ScopedCommand.Process(connection, function);
        }

        public static void Process(this IScopedConnection connection, Action<IScopedConnection, ScopedTransaction.TransactionClosure> action)
        {
            ScopedTransaction.Process(connection, action);
        }

        public static T Process<T>(this IScopedConnection connection, Func<IScopedConnection, ScopedTransaction.TransactionClosure, T> function)
        {
            return ScopedTransaction.Process(connection, function);
        }
    }
}
