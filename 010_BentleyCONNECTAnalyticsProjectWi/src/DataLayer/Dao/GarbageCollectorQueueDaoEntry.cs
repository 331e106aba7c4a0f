/*
 * Immutable record of one garbage collector queue entry; ToString gives for example E5-O<guid>-R12
 * for QueueEntryId 5 and DistRecordId 12.
 */
using System;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao
{
    class GarbageCollectorQueueDaoEntry
    {
        public GarbageCollectorQueueDaoEntry( ulong queueEntryId, Guid objGuid, ulong distRecordId )
        {
            QueueEntryId = queueEntryId;
            ObjGuid = objGuid;
            DistRecordId = distRecordId;
        }

        public ulong QueueEntryId { get; private set; }
        public Guid ObjGuid { get; private set; }
        public ulong DistRecordId { get; private set; }

        public override string ToString()
        {
            return string.Format("E{0}-O{1}-R{2}", QueueEntryId, ObjGuid, DistRecordId);
        }
    }
}
