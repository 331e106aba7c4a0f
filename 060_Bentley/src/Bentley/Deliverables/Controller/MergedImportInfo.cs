/*
 * Wraps one package file's IImportFileInfo and forwards its members, but keeps its own target
 * folder and version label, which the import may change without writing them back. The import's
 * steps set action, the satellite flags and originalID as they decide a document's fate.
 * MakeVersionAndCheckUniqueness links a document to another package document and takes over that
 * document's labels, and ChangeVersion then picks a label outside that set.
 */
using System;
using System.Collections.Generic;
using Bentley.Deliverables.Common;

namespace Bentley.Deliverables.Controller
{
    /// <summary>
    /// A document of the package with what the import does with it: its action, the document it versions and the
    /// version labels already in use.
    /// </summary>
    internal class MergedImportInfo : IImportFileInfo
    {
        private readonly IDocumentStorage m_documentStorage;
        private readonly IImportFileInfo m_fileInfo;
        private readonly IFileBindingsCollector m_bindingsCollector;
        /// <summary>
        /// Version labels already in use for the same document chain, compared without case, so "A"
        /// and "a" clash.
        /// </summary>
        private readonly HashSet<string> m_existingVersions = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Copied from the file info at construction; SetTargetFolderId changes only this copy.
        /// </summary>
        private int m_targetFolderId;
        private string m_version;

        /// <summary>
        /// Default means no step has decided anything yet; Import treats only Default documents as
        /// new.
        /// </summary>
        internal ImportAction action = ImportAction.Default;
        internal bool processedAsSatellite;
        internal bool isSatellite;
        /// <summary>
        /// Storage id of the first document in a version chain, or Guid.Empty when the document is
        /// not a version.
        /// </summary>
        internal Guid originalID = Guid.Empty;

        internal MergedImportInfo(IDocumentStorage documentStorage, IImportFileInfo fileInfo, IFileBindingsCollector bindingsCollector)
        {
            m_documentStorage = documentStorage;
            m_fileInfo = fileInfo;
            m_bindingsCollector = bindingsCollector;
            m_targetFolderId = fileInfo.GetTargetFolderId();
            // Null attributes are read as an empty dictionary, so the storage always gets a
            // dictionary to extract the label from.
            m_version = documentStorage.ExtractVersion(fileInfo.GetAttributes() ?? new Dictionary<string, string>());
        }

        internal string Version => m_version;

        internal string GetDocumentName()
        {
            return m_documentStorage.ExtractName(m_fileInfo.GetAttributes() ?? new Dictionary<string, string>());
        }

        internal void SetTargetFolderId(int folderId)
        {
            m_targetFolderId = folderId;
        }

        internal void AddExistingVersion(string versionLabel)
        {
            // Null or empty labels are never recorded.
            if (!string.IsNullOrEmpty(versionLabel))
            {
                m_existingVersions.Add(versionLabel);
            }
        }

        internal bool IsVersionEmptyOrDuplicate()
        {
            return string.IsNullOrEmpty(m_version) || m_existingVersions.Contains(m_version);
        }

        /// <summary>
        /// Makes this document a new version of another document of the package.
        /// </summary>
        /// <returns>False where its version label is empty or already used by the other one.</returns>
        internal bool MakeVersionAndCheckUniqueness(MergedImportInfo conflictingDocument)
        {
            action = ImportAction.CreateNewVersion;
            // The chain's root is reused, so versions of versions all point at one original: if B
            // versions A, then C, which versions B, gets A's id.
            originalID = conflictingDocument.originalID != Guid.Empty ? conflictingDocument.originalID : conflictingDocument.GetExternalId();
            m_versionOf = conflictingDocument;
            // Takes over every label of the other document and that document's own label, so the
            // new label must differ from all of them.
            foreach (string version in conflictingDocument.m_existingVersions)
            {
                m_existingVersions.Add(version);
            }
            AddExistingVersion(conflictingDocument.m_version);
            return !IsVersionEmptyOrDuplicate();
        }

        private MergedImportInfo m_versionOf;

        /// <summary>The package document this one is a new version of (imported before it).</summary>
        internal MergedImportInfo VersionOf => m_versionOf;

        /// <summary>Gives the version the label the version postfix makes unique.</summary>
        internal void ChangeVersion(string versionPostfix)
        {
            // An empty label starts from "1".
            string baseVersion = string.IsNullOrEmpty(m_version) ? "1" : m_version;
            string candidate = baseVersion + versionPostfix;
            // Example with label "2" and postfix "b": if "2b" and "2b2" are both in use, the loop
            // tries "2b2" and then settles on "2b3".
            for (int i = 2; m_existingVersions.Contains(candidate); ++i)
            {
                candidate = baseVersion + versionPostfix + i;
            }
            // The new label is not added to m_existingVersions.
            m_version = candidate;
        }

        internal void SetVersionDocumentId(Guid versionDocumentId)
        {
            m_fileInfo.SetExternalId(versionDocumentId);
            // The bindings collector is told only if there is one.
            m_bindingsCollector?.SetFileVersionId(m_fileInfo.GetFileId(), versionDocumentId);
        }

        public Guid GetExternalId() => m_fileInfo.GetExternalId();

        public void SetExternalId(Guid docId) => m_fileInfo.SetExternalId(docId);

        public int GetTargetFolderId() => m_targetFolderId;

        public string GetFileName() => m_fileInfo.GetFileName();

        public long GetFileSize() => m_fileInfo.GetFileSize();

        public Guid GetFileId() => m_fileInfo.GetFileId();

        public FileDescriptor GetFileDescriptor() => m_fileInfo.GetFileDescriptor();

        public Guid GetBindingId() => m_fileInfo.GetBindingId();

        public void SetBindingDocumentId(IImportSource importSource, Guid documentId) => m_fileInfo.SetBindingDocumentId(importSource, documentId);

        public Dictionary<string, string> GetAttributes() => m_fileInfo.GetAttributes();
    }

    /// <summary>The document and file names that the package already uses in one folder.</summary>
    internal class ExistingNamesList
    {
        /// <summary>
        /// Both maps are keyed case-insensitively by name, and each holds the package document that
        /// already uses that name.
        /// </summary>
        internal Dictionary<string, MergedImportInfo> m_documentNames = new Dictionary<string, MergedImportInfo>(StringComparer.OrdinalIgnoreCase);
        internal Dictionary<string, MergedImportInfo> m_fileNames = new Dictionary<string, MergedImportInfo>(StringComparer.OrdinalIgnoreCase);
    }
}
