using System;
using System.Collections.Generic;

namespace Bentley.Deliverables.WebUI.Downloads
{
    /// <summary>Combined interface to handle document scheme requests and related callbacks to JavaScript.</summary>
    public interface IDocumentDownloadProcessor : IDisposable
    {
        List<DocumentDownloading> CurrentDownloads { get; }

        void StartDocumentDownload(Guid documentId);

        /// <summary>
        /// Cancels a download by the document id. This method can be called from the JS client.
        /// </summary>
        /// <param name="documentId"> The id of the document to stop the download</param>
        /// <returns>
        /// <c>true</c> if downloading exists for the given document and the cancellation was successful.
        /// <c>false</c> if there is no active downloading for this document or the process failed.
        /// </returns>
        bool CancelDownloadByDocumentId(Guid documentId);

        /// <summary>Deletes the downloaded file or directory.</summary>
        /// <param name="documentId"> The full path id that leads to the file or directory</param>
        /// <returns>
        /// <c>true</c> if a directory or file with the id has been successfully found and deleted.
        /// <c>false</c> if directory or file with the id has not been found or is protected/inaccessible.
        /// </returns>
        bool CleanupByPathId(Guid? documentId = null);
    }

}
