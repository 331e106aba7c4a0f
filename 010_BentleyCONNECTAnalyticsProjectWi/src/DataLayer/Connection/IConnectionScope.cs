/*
 * Defines a disposable scope that exposes a scoped database connection through its Connection
 * property.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Connection
{
  using System;
  using System.Data.SqlClient;

  public interface IConnectionScope : IDisposable
  {
    IScopedConnection Connection { get; }
  }
}
