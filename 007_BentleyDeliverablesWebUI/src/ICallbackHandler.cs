using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Bentley.Deliverables.WebUI
{
    /// <summary>Interface to be used by the Bentley.Deliverables.WebUI for any callback that needs to be performed.</summary>
    public interface ICallbackHandler
    {
        #region Document Browsing

        /// <summary>Browse for documents in a document list.</summary>
        TaskCompletionSource<IEnumerable<Guid>> BrowseDocuments(ISession session, IntPtr parentWindow);

        /// <summary>
        /// Show the containing folder of a document in a document list.
        /// </summary>
        bool SelectDocument(ISession session, Guid documentId);

        /// <summary>
        /// Show the contents (in File Explorer) of a given document folder.
        /// </summary>
        bool ShowFolderContents(ISession session, Guid projectId, ICollection<Guid> documentIds, bool highlightDocuments);

        #endregion Document Browsing

        #region Package Info

        void SelectIssuedPackage(ISession session, long projectId, Guid packageId);

        void ReloadPackageList(ISession session, long projectId, PackageListType listType);

        void RefreshPackageInformationInList(ISession session, long projectId, PackageListType listType, Guid packageId);

        /// <summary>
        /// Removes the package information form the Drafts list.
        /// </summary>
        /// <param name="session">The current session.</param>
        /// <param name="projectId">The current project id.</param>
        /// <param name="packageId">The package id.</param>
        void RemovePackageFromDraftsList(ISession session, long projectId, Guid packageId);

        #endregion Package Info

        #region Import Folder Handling

        ImportFolder EnsureImportFolder(ISession session, long projectId, bool isIncomming, string rootSubpath, bool isFirstLinkedProject);

        int EnsureImportSubfolder(ISession session, int projectId, string packageSubpath);

        Guid GetExistingFolderGuid(ISession session, int projectId, string subpath);

        #endregion Import Folder Handling

        string GetRegistryKeyPositionsPath();

        #region Document Download Handling

        /// <summary>
        /// Retrieves the versions (using Document.GetManagedVersionHistory) for a list of documents
        /// known by the Deliverables data model (<see cref="Document"/>, <paramref name="documentIds"/>)
        /// </summary>
        /// <param name="session">The session to fetch data from</param>
        /// <param name="documentIds">The list of ids to fetch history for</param>
        /// <returns>A dictionary with keys being each of the input ids, and the version history as a value</returns>
        Dictionary<Guid, IEnumerable<DocumentVersion>> DocumentsGetVersions(ISession session, ICollection<Guid> documentIds);

        /// <summary>
        /// Gets all the managed ID's of the things referenced by the current document.
        /// Compares the list of all referenced things against references already on the PDM model
        /// (approximately, as deliverables may have been updated since a package was last opened)
        /// </summary>
        /// <param name="session">The session to fetch data from</param>
        /// <param name="documentId">The id to fetch references for</param>
        /// <returns>A list of IDs not known on the Deliverables model</returns>
        IEnumerable<Guid> DocumentGetAllReferences(ISession session, Guid documentId);

        #endregion Document Download Handlings
    }
}
