using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto
{
    public class QueuedRevisionRecord
    {
        public QueuedRevisionRecord(ulong queueRowId, ulong eventRowId, ulong recordRowId, RevisionRecord record, string serialized, ulong revisionNumber, ulong subscriberId)
        {
            QueueRowId = queueRowId;
            SubscriberId = subscriberId;
            EventRowId = eventRowId;
            RevisionNumber = revisionNumber;
            Serialized = serialized;
            Record = record;
            RecordRowId = recordRowId;
        }

        public ulong EventRowId { get; private set; }

        /// <summary>
        /// Gets ROWID of item in source table. 
        /// </summary>
        public ulong RecordRowId { get; private set; }

        /// <summary>
        /// Gets ROWID of item in queue table
        /// </summary>
        public ulong QueueRowId { get; private set; }

        /// <summary>
        /// Gets ID of subscriber that must receive this queued record.
        /// </summary>
        public ulong SubscriberId { get; private set; }

        public RevisionRecord Record { get; private set; }

        public string Serialized { get; private set; }

        public ulong RevisionNumber { get; private set; }
    }
}
