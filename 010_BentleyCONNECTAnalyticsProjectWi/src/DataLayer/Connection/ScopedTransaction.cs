/*
 * Runs a callback inside a transaction and then commits or rolls it back. Each static Process
 * helper begins the transaction and passes the callback the transactional connection plus a
 * TransactionClosure preset to Commit. Afterwards it commits unless the callback set OnClose to
 * Rollback, and the using block then disposes the transaction. Commands must be created from the
 * connection passed to the callback, not the outer one, to take part in the transaction.
 */
using System;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection
{
    public class ScopedTransaction : IScopedTransaction, IDisposable
    {
        public ScopedTransaction(IScopedConnection scopedConnection)
        {
            Connection = scopedConnection;
        }

        public static void Process(IScopedConnection connection, Action<IScopedConnection, TransactionClosure> action)
        {
            using (var tran = connection.BeginTransaction())
            {
                var closure = new TransactionClosure { OnClose = ClosureType.Commit };
                // If the callback throws, neither Commit nor Rollback runs here; only the
                // transaction's Dispose follows.
                action(tran.Connection, closure);
                if (closure.OnClose == ClosureType.Commit)
                {
                    tran.Commit();
                }
                else
                {
                    tran.Rollback();
                }
            }
        }

        public static void Process<T1>(IScopedConnection connection, T1 param, Action<IScopedConnection, TransactionClosure, T1> action)
        {
            using (var tran = connection.BeginTransaction())
            {
                var closure = new TransactionClosure { OnClose = ClosureType.Commit };
                action(tran.Connection, closure, param);
                if (closure.OnClose == ClosureType.Commit)
                {
                    tran.Commit();
                }
                else
                {
                    tran.Rollback();
                }
            }
        }
        
        public static T Process<T>(IScopedConnection connection, Func<IScopedConnection, TransactionClosure, T> function)
        {
            using (var tran = connection.BeginTransaction())
            {
                var closure = new TransactionClosure { OnClose = ClosureType.Commit };
                // The result is returned whether the transaction was committed or rolled back.
                var result = function(tran.Connection, closure);
                if (closure.OnClose == ClosureType.Commit)
                {
                    tran.Commit();
                }
                else
                {
                    tran.Rollback();
                }
                return result;
            }
        }

        public void Dispose()
        {
            // Clearing Connection before disposing makes a second Dispose call do nothing. After
            // Dispose, Commit and Rollback can no longer be used, because Connection is null.
            var conn = Connection;
            Connection = null;
            if (conn != null)
            {
                conn.Transaction.Dispose();
            }
        }
        public IScopedConnection Connection { get; private set; }

        public void Commit()
        {
            Connection.Transaction.Commit();
        }

        public void Rollback()
        {
            Connection.Transaction.Rollback();
        }

        public enum ClosureType
        {
            Commit,
            Rollback
        }

        public class TransactionClosure
        {
            public ClosureType OnClose { get; set; }
        }
    }
}
