/*
 * Turns a cloud package attachment into an import-file description: the constructor copies the
 * size, id, URI and name. When a binding of the external type has a GUID URL, the constructor also
 * stores that binding id and asks the DocumentRevisionResolver for the external document id of
 * that revision. Otherwise the external id stays Guid.Empty; SetExternalId can overwrite it later.
 * SetBindingDocumentId records the file-to-document pairing in the import source's bindings
 * collector.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Bentley.Deliverables.Common;
using Bentley.Deliverables.Gateway;
using Bentley.Deliverables.Storage;
using Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS;
using Microsoft.Extensions.Logging;

namespace Bentley.Deliverables.WebUI
{
    internal class CloudImportFileInfo : IImportFileInfo
    {
        private readonly long m_size;
        private readonly string m_fileUri;
        private readonly string m_fileName;

        private readonly int m_projectId;

        private Guid m_externalId = Guid.Empty;
        private readonly Guid m_fileId = Guid.Empty;
        private readonly Guid m_bindingId = Guid.Empty;

        public CloudImportFileInfo(int projectId, PackageAttachment file, DocumentRevisionResolver revisionResolver)
        {
            m_projectId = projectId;
            m_size = file.FileSize;
            m_fileId = file.FileId;
            m_fileUri = file.Uri;
            m_fileName = file.FileName;

            // With no matching binding, IsValid is false, the resolver is not called, and both the
            // binding id and the external id stay Guid.Empty.
            BoundDocumentId id = ExtractBindingId(file.Bindings);
            if (id.IsValid)
            {
                m_bindingId = id.BindingId;
                m_externalId = revisionResolver.Resolve(id.DocumentId, id.Revision);
            }
        }

        /// <summary>
        /// Only the first binding whose type matches and whose BindingUrl parses as a GUID is used;
        /// this GUID check is what keeps Guid.Parse in BoundDocumentId from throwing.
        /// </summary>
        internal static BoundDocumentId ExtractBindingId(IEnumerable<PackageAttachmentBinding> bindings)
        {
            return new BoundDocumentId(
                bindings
                .FirstOrDefault(x =>
                    x.BindingType == BRIRIBEX.Model.Enum.FileSourceType.ProjectWiseExternal
                    && Guid.TryParse(x.BindingUrl, out _))
            );
        }

        public Guid GetExternalId() => m_externalId;

        public void SetExternalId(Guid docId) => m_externalId = docId;

        public int GetTargetFolderId() => m_projectId;

        public string GetFileName() => m_fileName;

        public long GetFileSize() => m_size;

        public Guid GetFileId() => m_fileId;

        /// <summary>
        /// Only BlobAddress is filled; the file is located by its URI.
        /// </summary>
        public FileDescriptor GetFileDescriptor()=> new FileDescriptor() 
        {
            BlobAddress = m_fileUri
        };

        public Guid GetBindingId() => m_bindingId;

        /// <summary>
        /// Records fileId mapped to documentId together with the binding id from the constructor,
        /// which is Guid.Empty when no binding matched.
        /// </summary>
        public void SetBindingDocumentId(IImportSource importSource, Guid documentId)=> importSource.GetFileBindingsCollector()
                .AddBinding(m_fileId, documentId, m_bindingId);


        /// <summary>
        /// Returns a new empty dictionary on each call; cloud files carry no attributes here.
        /// </summary>
        public Dictionary<string, string> GetAttributes()
        {
            return new Dictionary<string, string>();
        }
    }

    /// <summary>
    /// A null binding gives IsValid false, with empty ids and revision 0.
    /// </summary>
    internal class BoundDocumentId
    {
        public Guid BindingId { get; }
        public Guid DocumentId { get; }
        public int Revision { get; }
        public bool IsValid { get; } = true;

        internal BoundDocumentId(PackageAttachmentBinding binding)
        {
            if (binding == null)
            {
                IsValid = false;
                return;
            }
            BindingId = binding.BindingId;
            DocumentId = Guid.Parse(binding.BindingUrl);
            Revision = binding.Revision;
        }
    }
}
