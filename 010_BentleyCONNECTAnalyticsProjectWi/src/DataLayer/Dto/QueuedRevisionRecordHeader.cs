/*
 * Mutable header for a queued record: it pairs the queue header and record ids with a subscriber
 * and an object Guid.
 */
using System;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto
{
    internal class QueuedRevisionRecordHeader
    {
        public ulong QueuedHeaderId { get; set; }
        public ulong SubscriberId { get; set; }
        public Guid ObjectGuid { get; set; }
        public ulong QueuedRecordId { get; set; }
    }
}
