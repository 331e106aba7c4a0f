/*
 * Data holder for one file attached to a response. Every field is public and mutable, and
 * PwSequenceNo starts at -1 rather than 0.
 */
using System;

namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
    public class PWResponseAttachment
    {
        /// <summary>
        /// Default is -1;
        /// </summary>
        public int PwSequenceNo = -1;
        public Guid FileId;
        public Guid FileInstanceId;
        public string FileName;
        public string FileType;
        public string UploadedPath;
        public Guid PWAttachmentGuid;
        public Guid BindingId;
        public Uri TransmittalDocUri;
        public PWAttachmentState State;
        public long Size;
    }
}
