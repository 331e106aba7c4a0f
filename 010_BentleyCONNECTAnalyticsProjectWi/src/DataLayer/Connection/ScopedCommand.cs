/*
 * Hands a caller's callback a fresh command created on a scoped connection, then disposes the
 * command when the callback returns. The command must not be kept or used after that.
 */
using System;
using System.Data.Common;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection
{
    public class ScopedCommand
    {
        private static DbCommand GetCommand(IScopedConnection connection)
        {
            var result = connection.DbConnection.CreateCommand();
            // This enlists the command in the scoped connection's transaction. Without it,
            // commands sent through a transactional connection would run outside that transaction.
            if (connection.Transaction != null)
            {
                result.Transaction = connection.Transaction;
            }
            return result;
        }

        public static void Process(IScopedConnection connection, Action<DbCommand> action)
        {
            using(var cmd = GetCommand(connection))
            {
                action(cmd);
            }
        }

        public static T Process<T>(IScopedConnection connection, Func<DbCommand, T> function)
        {
            using (var cmd = GetCommand(connection))
            {
                return function(cmd);
            }
        }
    }
}
