/*
 * Declares the distribution-record operations that DistributionRecordDao and its per-database
 * implementations share. These are inserting a JSON record keyed by type, object guid, revision
 * and ordinal number, looking records up by id or guid, and purging records.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao {

    using System;
    using System.Collections.Generic;

    using Connection;

    internal interface IDistributionRecordDao {
        ulong? InsertRecord(IScopedConnection connection, ulong typeid, Guid objGuid, ulong revisionId, ulong ordinalNo, string json); // returns null if the entries are already there

        DistributionRecordDaoEntry LoadEntryById(IScopedConnection connection, ulong id); // null if not found

        /// <summary>
        /// When endOrdinalNo is left as null, no ordinal bound is passed to the implementation.
        /// </summary>
        DistributionRecordDaoEntry FindLastEntryByGuid(IScopedConnection connection, Guid guid, ulong? endOrdinalNo = null); // null if not found

        List<DistributionRecordDaoEntry> FindNonCurrentEntriesByGuid(IScopedConnection connection, Guid guid, uint maxCount);

        void PurgeEntryNotReferencedByEvents(IScopedConnection connection, ulong recordId);
        DistributionRecordDaoEntry FindOldestEntry(IScopedConnection dbConnection);
    }
}
