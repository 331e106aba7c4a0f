/*
 * Declares access to the dynamic hooked tables for a source id, with calls to verify or create
 * each table entry's rev table.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
  using Connection;
  using System;
  using System.Collections.Generic;
  using Tables;

  internal interface IDynamicTableDao
  {
    IEnumerable<HookedTableEntry> GetDynamicTables(
      IScopedConnection connection,
      Guid sourceId
    );

    bool VerifyRevTable(IScopedConnection connection, HookedTableEntry tableEntry);
    void CreateRevTable(IScopedConnection connection, HookedTableEntry tableEntry);
  }
}
