/*
 * Turns joined queue, event and distribution-record rows into revision records. The stored JSON
 * record is parsed, its header is rebuilt with revision and event details, and the record is
 * serialized again as indented JSON. PushQueueDaoEntryToDto drives this by calling the other two
 * methods in turn.
 */
namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer
{
    using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dao;
    using Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto;
    using Bentley.CONNECT.Analytics.UploadClient;
    using Newtonsoft.Json;

    internal static class DaoConvert
    {
        public static QueuedRevisionRecord PushQueueDaoEntryToDto(PushQueueDaoJoinedEntry entry)
        {
            var dto = DaoConvert.DistributionRecordDaoEntryToDto(entry.RecordRow);
            // Object type comes from the stored record's header, the revision number from the
            // record row, and the source revision, timestamp and origin from the event row. Value
            // throws if the event timestamp is null.
            var rh = new RevisionRecordHeader(dto.Record.Header.ObjectType, dto.ObjectId, entry.RecordRow.ObjectRevisionNumber, entry.EventRow.SourceRevision, entry.EventRow.EventTimestampUtc.Value, entry.EventRow.EventOrigin);
            var rr = new RevisionRecord(rh, dto.Record.Content);
            var rrSerialized = SerializeRevisionRecord(rr);

            // The result carries both the record object and its serialized text, along with the
            // queue row, event, distribution record and subscription ids.
            return new QueuedRevisionRecord(
                entry.QueueRow.QueueRowId,
                entry.QueueRow.EventId,
                entry.EventRow.DistRecordId,
                rr,
                rrSerialized,
                entry.EventRow.SourceRevision,
                entry.QueueRow.SubscriptionId);
        }

        /// <summary>
        /// Serializes the revision record by applying control character escaping and JSON serialization.
        /// </summary>
        /// <param name="rec">The revision record.</param>
        /// <returns>The serialized data.</returns>
        public static string SerializeRevisionRecord(RevisionRecord rec)
        {
            var serialized = JsonConvert.SerializeObject(rec, Formatting.Indented);

            return serialized;
        }

        public static DistributionRecordEntry DistributionRecordDaoEntryToDto(DistributionRecordDaoEntry r)
        {
            // Record is null when Data is null; otherwise the JSON is parsed, and the raw text is
            // kept alongside it.
            return new DistributionRecordEntry(
                r.DistRecordId, 
                r.ObjectGuid, 
                r.TypeNameId,
                r.Data != null ? JsonConvert.DeserializeObject<RevisionRecord>(r.Data) : null,
                r.Data);
        }
    }
}
