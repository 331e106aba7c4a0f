/*
 * Holds shared state for building audit trail details: the last saved drafts, the issue record in
 * progress, storage settings and Guid-keyed name lookups for recipients, files, items, attributes
 * and folders. AuditTrailRecord is one finished audit row.
 */
using System;
using System.Collections.Generic;
using BRIRIBEX.Audit;
using Bentley.Deliverables.Gateway.TransmittalTypes;
using BRIRIBEX.Model.Enum;

namespace Bentley.Deliverables.Gateway.Helpers
{
    public class AuditTrailDetailsContext
    {

        internal BRIRIBEX.Audit.SaveDraft LastSavedState { get; set; }

        internal BRIRIBEX.Audit.SaveRFIDraft LastSavedRFIState { get; set; }

        internal BRIRIBEX.Audit.SaveRFIDraft.Question LastSavedRFIQuestion { get; set; }

        internal AuditTrailRecord CurrentIssueOperation { get; set; }

        internal IDictionary<Guid, EBStorageSettings> EBStorageSettings { get; set; }

        public bool IsExporting { get; set; }

        /// <summary>
        /// Log scope to provide context for operations
        /// </summary>
        public ILogContext LogScope { get; internal set; }

        internal Dictionary<Guid, string> RecipientNames = new Dictionary<Guid, string>();
        internal Dictionary<Guid, string> FileNames = new Dictionary<Guid, string>();
        internal Dictionary<Guid, string> ItemNames = new Dictionary<Guid, string>();
        internal Dictionary<Guid, Dictionary<Guid, string>> ItemAttributes { get; set; } = new Dictionary<Guid, Dictionary<Guid, string>>();
        /// <summary>
        /// Reverse lookup from an attribute id back to the outer Guid key it sits under in
        /// ItemAttributes.
        /// </summary>
        internal Dictionary<Guid, Guid> ItemIdByAttributeId = new Dictionary<Guid, Guid>();
        internal Dictionary<Guid, string> FolderNames = new Dictionary<Guid, string>();
        internal Dictionary<Guid, Guid> FolderParents = new Dictionary<Guid, Guid>();
        internal Dictionary<int, string> PackageProperties = new Dictionary<int, string>();
    }

    public class AuditTrailRecord
    {
        public string UserName { get; set; }

        public string Action { get; set; }

        public DateTime TimeStamp { get; set; }

        public string Details { get; set; }

        public string TimeSortKey { get; set; }

        public AuditTrailRecord(string name, DateTime time, AuditOperationType operation, string details)
        {
            UserName = name;
            // SpecifyKind relabels the value as UTC without converting it, so a local time passed
            // in keeps its clock reading.
            TimeStamp = DateTime.SpecifyKind(time, DateTimeKind.Utc);
            // D20 zero-pads the ticks to 20 digits so ordinal string order matches time order,
            // e.g. 5 ticks gives "00000000000000000005".
            TimeSortKey = time.Ticks.ToString("D20");
            // Action text is whatever name AuditTrailCollector gives the operation type.
            Action = AuditTrailCollector.GetOperationName(operation);
            Details = details;
        }
    }
}
