/*
 * Wraps an ADO.NET connection together with its current transaction. BeginTransaction returns a
 * disposable handle that commits or rolls back and links back to its connection.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection
{
  using System;
  using System.Data.Common;
  using System.Data.SqlClient;

  public interface IScopedConnection
  {
    DbConnection DbConnection { get; }
    DbTransaction Transaction { get; }
    IScopedTransaction BeginTransaction();
  }

  public interface IScopedTransaction : IDisposable
  {
    IScopedConnection Connection { get; }
    void Commit();
    void Rollback();
  }
}
