/*
 * Holds the state shared while audit trail details are built. This covers the last saved draft,
 * RFI draft and question, the current issue operation record, storage settings keyed by Guid, an
 * export flag, and lookup tables of names that start empty.
 */
using BRIRIBEX.Audit;
using System;
using System.Collections.Generic;

namespace ProjectWise.Deliverables.Management.Client.Managed.Helpers
{
    public class AuditTrailDetailsContext
    {
        internal SaveDraft LastSavedState { get; set; }
        internal SaveRFIDraft LastSavedRFIState { get; set; }
        internal SaveRFIDraft.Question LastSavedRFIQuestion { get; set; }
        internal AuditTrailRecord CurrentIssueOperation { get; set; }
        internal IDictionary<Guid, TransmittalTypes.EBStorageSettings> EBStorageSettings { get; set; }

        public bool IsExporting { get; set; }

        /// <summary>
        /// Each lookup table is created empty with the instance, so callers can add entries without
        /// a null check.
        /// </summary>
        internal Dictionary<Guid, string> RecipientNames = new Dictionary<Guid, string>();
        internal Dictionary<Guid, string> FileNames = new Dictionary<Guid, string>();
        internal Dictionary<Guid, string> ItemNames = new Dictionary<Guid, string>();
        /// <summary>
        /// Keyed by item id, then by attribute id.
        /// </summary>
        internal Dictionary<Guid, Dictionary<Guid, string>> ItemAttributes = new Dictionary<Guid, Dictionary<Guid, string>>();

        /// <summary>
        /// Reverse lookup from an attribute id back to the item that owns it.
        /// </summary>
        internal Dictionary<Guid, Guid> ItemIdByAttributeId = new Dictionary<Guid, Guid>();

        internal Dictionary<Guid, string> FolderNames = new Dictionary<Guid, string>();
        /// <summary>
        /// Maps a folder id to its parent folder id.
        /// </summary>
        internal Dictionary<Guid, Guid> FolderParents = new Dictionary<Guid, Guid>();

        internal Dictionary<int, string> PackageProperties = new Dictionary<int, string>();

    }
}
