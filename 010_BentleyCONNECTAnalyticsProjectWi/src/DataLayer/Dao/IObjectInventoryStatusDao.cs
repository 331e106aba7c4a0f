/*
 * Declares inventory progress tracking keyed by object type id. Progress is initialised against a
 * hooked table, advanced with batches of object ids, the previous last ids and a processed count,
 * and finally marked complete. It also records a maximum union ordinal per type, with a bulk
 * variant for empty tables that returns a set of type ids. GetCompleteUnionOrdinal reports success
 * as a Boolean and hands back the ordinal through an out parameter.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
  using Connection;
  using System;
  using System.Collections.Generic;
  using Tables;

  internal interface IObjectInventoryStatusDao
  {
    ObjectInventoryStatusDaoEntry GetObjectStatus(
      IScopedConnection connection,
      UInt64 typeId
    );

    Dictionary<ulong, bool> GetIsCompletedForKnownObjects(
      IScopedConnection connection
    );

    Tuple<UInt64, UInt64> GetProgress(
      IScopedConnection connection
    );

    Boolean RecordInventoryProgress(
      IScopedConnection connection,
      UInt64 typeId,
      ObjectIdVal[] objectIds,
      ObjectIdVal[] prevLastIds,
      UInt64 countProcessed
    );

    void RecordInventoryComplete(
      IScopedConnection connection,
      UInt64 typeId,
      UInt64 countProcessed
    );

    void RecordMaxUnionOrdinal(
      IScopedConnection connection,
      UInt64 typeId,
      UInt64 maxOrdinalNo
    );

    Boolean GetCompleteUnionOrdinal(
      IScopedConnection connection,
      IDictionary<string, UInt64> objectTypeMap,
      IEnumerable<HookedTableEntry> tables,
      out UInt64 maxSafeOrdinalNo
    );

    Boolean InitInventoryProgress(
      IScopedConnection connection,
      UInt64 typeId,
      HookedTable table
    );

    HashSet<UInt64> RecordMaxUnionOrdinalsForEmptyTables(
      IScopedConnection connection,
      IDictionary<string, UInt64> objectTypeMap,
      IEnumerable<HookedTableEntry> tables,
      UInt64 maxOrdinalNo
    );
  }
}
