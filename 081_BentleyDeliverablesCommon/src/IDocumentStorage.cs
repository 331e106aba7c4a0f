using System;
using System.Collections.Generic;
using System.Security.Permissions;
using Bentley.Deliverables.Common;

namespace Bentley.Deliverables.Common
{
    [System.Security.SecuritySafeCritical]
    public interface IDocumentStorage
    {
        /// <summary>
        /// Create a new version of the document.
        /// </summary>
        /// <param name="importSource">
        /// IImportSource object
        /// </param>
        /// <param name="originalId">
        /// Id of the original document.
        /// </param>
        /// <param name="versionString">
        /// Version for the new document, ignored in PWSS.
        /// </param>
        ///
        /// <param name="relationCollector">
        /// NULL in case of post-upload, otherwise an instance of IRelationCollector.
        /// </param>
        /// <returns>
        /// Id of the new document.
        /// </returns>
        Guid CreateNewVersion(IImportSource importSource, Guid originalId, string versionString, IRelationCollector relationCollector);

        /// <summary>
        /// Extracts version information for import extended attribute mapping or transmittals generation.
        /// </summary>
        /// <param name="attributeMap"> Extended properties. </param>
        /// <returns> Version information. </returns>
        string ExtractVersion(Dictionary<string, string> attributeMap);

        /// <summary>
        /// Extracts document name for import extended attribute mapping or transmittals generation.
        /// </summary>
        /// <param name="attributeMap"> Extended properties. </param>
        /// <returns> Document name. </returns>
        string ExtractName(Dictionary<string, string> attributeMap);

        /// <summary>
        /// Retrieve max length allocated for version.
        /// </summary>
        ushort GetMaxVersionFieldLength();

        /// <summary>
        /// Find documents by name within folder, and documents by file name that are in folder.
        /// </summary>
        /// <param name="folderToFileNames"> Map of folders to list of file names. </param>
        /// <param name="folderToDocumentNames"> Map of folders to list of document names. </param>
        /// <returns> Name-indexed collection of document name matches.</returns>
        IStorageDocuments FindPossibleConflictingItems(
            Dictionary<int, HashSet<string>> folderToFileNames,
            Dictionary<int, HashSet<string>> folderToDocumentNames);

        /// <summary>
        /// Restores references.
        /// </summary>
        /// <param name="progressControl"> The progress control. </param>
        /// <returns>True if there were any errors, false otherwise.</returns>
        bool RestoreReferences(IProgressControl progressControl, int targetFolderId, IList<Guid> docIds);

        /// <summary>
        /// Locks specified documents if they are not already locked by someone else
        /// </summary>
        /// <param name="importSource">Import source.</param>
        /// <param name="docs">Documents to lock (check out).</param>
        void LockDocuments(IImportSource importSource, IList<IImportFileInfo> docs);

        /// <summary>
        /// Returns versioned documents for given document.
        /// </summary>
        /// <param name="originalDocId">ID of any document in versions tree.</param>
        /// <returns>List of document versions, including secondary versions.</returns>
        IStorageDocuments GetDocumentVersions( Guid originalDocId );

        /// <summary>
        /// Returns a collection of satellite documents.
        /// </summary>
        /// <param name="masterDocumentId">Id of the master document.</param>
        /// <returns>Collection of documents.</returns>
        IStorageDocuments SelectSatelliteDocuments( Guid masterDocumentId );

        /// <summary>
        /// Returns version numbers of the given documents.
        /// </summary>
        /// <param name="documentIds">Document IDs.</param>
        /// <returns>Map of document ID to version number.</returns>
        Dictionary<Guid, int> GetDocumentVersionNumbers(Guid[] documentIds);
        
        /// <summary>
        /// Returns the value to be used for the file name column for displaying in versions tab
        /// </summary>
        /// <returns>Value to be used for the file name column for displaying in versions tab</returns>
        string GetVersionViewColumnLabel();

        /// <summary>
        /// Returns processed file name for PW 10.0 grid.
        /// </summary>
        /// <param name="name">Name to process.</param>
        string PreprocessFileName(string name);

        /// <summary>
        /// Creates a subfolder with the requested parameters.
        /// </summary>
        /// <param name="parentId"> parent folder Id </param>
        /// <param name="name"> new folder name </param>
        /// <returns>New subfolder Id.</returns>
        int CreateSubfolder(int parentId, string name);

        ImportStatus ImportDocument(IImportSource importSource, IImportFileInfo doc, bool updateExisting, string filePath, FailedAttributeState attributeErrors);

        IRelationCollector CreateRelationCollector();

        void DestroyRelationCollector(IRelationCollector collector);

        /// <summary>
        /// Collects all primary versions for specified documents.
        /// </summary>
        /// <param name="documentGuids"> List of documents to consider. </param>
        /// <returns> Map of guid to info about primary version. </returns>
        Dictionary<Guid, DocumentVersionInfo> CollectDocumentPrimaryVersions(Guid[] documentGuids);
    }
}
