/*
 * Collects, per file id, the external document id and binding id gathered during an import, and
 * lets a later step replace the external id with a version document id. GetDocumentIds returns the
 * current external ids. FileBindingsInfo carries these values with lowercase JSON names.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Bentley.Deliverables.Common;
using Newtonsoft.Json;

namespace Bentley.Deliverables.WebUI
{
    internal class PortalFileBindingsCollector : IFileBindingsCollector
    {
        public Dictionary<Guid, FileBindingsInfo> BindingsByFileId { get; } = new Dictionary<Guid, FileBindingsInfo>();

        public void AddBinding(Guid fileId, Guid documentId, Guid bindingId)
        {
            // A second call for the same file replaces the earlier entry; VersionNo starts at 0
            // and nothing here changes it.
            BindingsByFileId[fileId] = new FileBindingsInfo
            {
                FileId = fileId, 
                ExternalId = documentId,
                BindingId = bindingId,
                VersionNo = 0,
            };
        }

        public Guid[] GetDocumentIds()
        {
            return BindingsByFileId.Values.Select(b => b.ExternalId).ToArray();
        }

        /// <summary>
        /// Unknown file ids are ignored; the entry is updated in place because FileBindingsInfo is
        /// a class.
        /// </summary>
        public void SetFileVersionId(Guid fileId, Guid versionDocumentId)
        {
            if (!BindingsByFileId.ContainsKey(fileId))
                return;
            BindingsByFileId[fileId].ExternalId = versionDocumentId;
        }
    }

    /// <summary>
    /// The fields are internal, but the JsonProperty attributes include them in Json.NET
    /// serialization.
    /// </summary>
    internal class FileBindingsInfo
    {
        [JsonProperty("fileId")]
        internal Guid FileId;

        [JsonProperty("externalId")]
        internal Guid ExternalId;

        [JsonProperty("bindingId")]
        internal Guid BindingId;

        [JsonProperty("versionNo")]
        internal int VersionNo;
    }
}
