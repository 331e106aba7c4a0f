/*
 * Data holder for one document in a transmittal, exposing Id for IGuidObject. It carries item,
 * binding, file and folder identifiers, display attribute values, and flags describing the
 * document's state.
 */
using System;

namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    using Helpers;

    public class PWTrDocument : IGuidObject
    {
        public Guid Id { get; set; }
        public Guid PwItemId;
        public Guid BindingId;
        /// <summary>
        /// Starts at -1 rather than 0, so an unset sequence number differs from sequence 0.
        /// </summary>
        public int PwSequenceNo = -1;
        public string Name;
        public Guid FileId;
        public string FileName;
        public string FileUri;
        public long FileSize;
        public int FolderId;
        public PWTrDocType DocumentType;
        public PWTrDocumentAttribute[] DisplayValues;
        public bool IsMissing;
        public bool IsRefMaster;
        public bool IsForwarded;
        public bool HasChanges;
        public ChangedDocumentState ChangedState;
    }
}
