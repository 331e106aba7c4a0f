/*
 * Holds one attachment record as plain public fields, with a settable Id for IGuidObject and a
 * sequence number that starts at -1.
 */
using System;

namespace Bentley.Deliverables.Gateway.TransmittalTypes {
    public class PWRFIAttachment : IGuidObject {
        public System.Guid Id { get; set; }
        public System.Guid FileId;
        public System.Guid PWAttachmentGuid;
        public System.Guid BindingId;
        public string FileName;
        public string FileType;
        public string FileUri;
        public PWAttachmentState State;
        public int PwSequenceNo = -1;
    }
}
