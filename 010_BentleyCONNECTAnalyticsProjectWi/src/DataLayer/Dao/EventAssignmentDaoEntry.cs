/*
 * Holds one event-assignment row as read from the database: its row id, the distribution record
 * and subscription it belongs to, whether it is published, its origin, its source record and
 * revision, and the UTC event time.
 */
using System;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    /// <summary>
    /// Represents entries in data base table
    /// </summary>
    internal class EventAssignmentDaoEntry
    {
	    /// <summary>
	    /// Values are stored exactly as given, with no checks, and the private setters keep them
	    /// fixed afterwards, so a later SetPublished on the DAO does not change an entry already
	    /// built.
	    /// </summary>
	    public EventAssignmentDaoEntry(UInt64 rowId, UInt64 distRecordId, UInt64 subscriptionId, bool isPublished, RevisionRecordOrigin eventOrigin, UInt64 sourceRecord, UInt64 sourceRevision, UtcDateTime eventTimestampUtc)
        {
			RowId = rowId;
        	EventTimestampUtc = eventTimestampUtc;
        	SourceRevision = sourceRevision;
        	SourceRecord = sourceRecord;
        	EventOrigin = eventOrigin;
        	IsPublished = isPublished;
        	SubscriptionId = subscriptionId;
        	DistRecordId = distRecordId;
        }

        public UInt64 RowId { get; private set; }
        public UInt64 DistRecordId { get; private set; }
        public UInt64 SubscriptionId { get; private set; }
        public bool IsPublished { get; private set; }
        public RevisionRecordOrigin EventOrigin { get; private set; }
        public UInt64 SourceRecord { get; private set; }
        public UInt64 SourceRevision { get; private set; }
        public UtcDateTime EventTimestampUtc { get; private set; }
    }
}
