using System;
using System.Collections.Generic;
using System.Linq;

namespace Bentley.Deliverables.Common
{
    /// <summary>
    /// Interface for file's extended properties.
    /// </summary>
    public interface IImportFileInfo
    {
        /// <summary>
        /// Returns mapped external id.
        /// </summary>
        Guid GetExternalId();

        /// <summary>
        /// Set external id for the file / document mapping.
        /// </summary>
        void SetExternalId(Guid docId);

        /// <summary>
        /// Used for post import question to the view with target folder ID to create if doco does not exist there.
        /// </summary>
        int GetTargetFolderId();

        /// <summary>
        /// Gets selected property of the file.
        /// </summary>
        string GetFileName();

        /// <summary>
        /// Gets selected property of the file.
        /// </summary>
        long GetFileSize();

        /// <summary>
        /// Gets selected property of the file.
        /// </summary>
        Guid GetFileId();

        /// <summary>
        /// Gets provider file descriptor of this file for operations.
        /// </summary>
        FileDescriptor GetFileDescriptor();

        /// <summary>
        /// Gets additional binding id for extracting from the bundle file.
        /// </summary>
        Guid GetBindingId();

        void SetBindingDocumentId(IImportSource importSource, Guid documentId);

        /// <summary>
        /// Gets user-defined attributes. IMPORTANT: This may request loading this information from the server.
        /// </summary>
        Dictionary<string, string> GetAttributes();
    }
}
