/*
 * Holds one stored distribution record: its row id, object id, type id, the revision record and
 * that record's serialized text, all set only by the constructor.
 */
using System;
using System.Collections.Generic;
using Bentley.CONNECT.Analytics.UploadClient;

namespace Bentley.CONNECT.Analytics.ProjectWiseUploadPlugin.DataLayer.Dto
{
    public class DistributionRecordEntry
    {
        public DistributionRecordEntry(ulong entryRowId, Guid objectId, ulong typeId, RevisionRecord record, String serialized)
        {
            ObjectId = objectId;
            TypeId = typeId;
            Serialized = serialized;
            Record = record;
            EntryRowId = entryRowId;
        }

        public ulong EntryRowId { get; private set; }
        public Guid  ObjectId { get; private set; }
        public RevisionRecord Record { get; private set; }
        public String Serialized { get; private set; }
        public ulong TypeId { get; private set; }

        public override string ToString()
        {
            // Builds text such as E5_Doc_[1,abc] for row 5, object type Doc and content values 1
            // and abc; the cast requires Record.Content.Data to implement IDictionary<string,
            // object>.
            return $"E{EntryRowId}_{Record.Header.ObjectType}_[{String.Join(",", ((IDictionary<string, object>)Record.Content.Data).Values)}]";
        }
    }
}
