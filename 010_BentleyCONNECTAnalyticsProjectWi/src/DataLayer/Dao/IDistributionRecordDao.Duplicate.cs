/*
 * Declares storage of distribution records, each carrying a type id, an object GUID, a revision,
 * an ordinal number and a JSON body. Records are found by numeric id, by GUID (the last entry,
 * optionally bounded by an ordinal that defaults to null) or as the oldest overall, and can be
 * purged by record id.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
  using Connection;
  using System;
  using System.Collections.Generic;

  internal interface IDistributionRecordDao
  {
    UInt64? InsertRecord(
      IScopedConnection connection,
      UInt64 typeid,
      Guid objGuid,
      UInt64 revisionId,
      UInt64 ordinalNo,
      string json
    );

    DistributionRecordDaoEntry LoadEntryById(
      IScopedConnection connection,
      UInt64 id
    );

    DistributionRecordDaoEntry FindLastEntryByGuid(
      IScopedConnection connection,
      Guid guid,
      ulong? endOrdinalNo = null
    );

    DistributionRecordDaoEntry FindOldestEntry(
      IScopedConnection connection    
    );

    List<DistributionRecordDaoEntry> FindNonCurrentEntriesByGuid(
      IScopedConnection connection,
      Guid guid,
      uint maxCount
    );

    void PurgeEntryNotReferencedByEvents(
      IScopedConnection connection,
      ulong recordId
    );
  }
}
