using System;
using System.Collections.Generic;

namespace Bentley.Deliverables.WebUI.Downloads
{
    internal interface IDocumentDownloadPathStorage
    {
        /// <summary>
        /// Key: Generated id, matching docummentId generated during registering the scheme.
        /// Value: full path to the directory
        /// </summary>
        Dictionary<Guid, string> TempDirectoryList { get; }

        /// <summary>
        /// Key Generated id, matching docummentId generated during registering the scheme.
        /// Value Full path to the file
        /// </summary>
        Dictionary<Guid, string> TempFileList { get; }

        /// <summary>
        /// Adds a new directory to the storage, with a unique Guid
        /// </summary>
        /// <param name="directoryPath">Path to the directory</param>
        /// <returns>The Guid id of the added directory</returns>
        Guid AddDirectory(string directoryPath);

        /// <summary>
        /// Adds a new file to the storage, with a unique Guid
        /// </summary>
        /// <param name="path">Path to the file</param>
        /// <returns>The Guid id of the added file</returns>
        Guid AddFile(string path);

        void Dispose();

        /// <summary>
        /// Removes a directory entry from the storage (if exists in the first place).
        /// </summary>
        /// <param name="id">The path Id associated with the directory to be removed</param>
        /// <returns><c>true</c> if the directory was successfully removed, <c>false</c> otherwise</returns>
        bool RemoveDirectory(Guid id);

        /// <summary>
        /// Removes a file entry from the storage (if exists in the first place).
        /// </summary>
        /// <param name="id">The path Id associated with the file to be removed</param>
        /// <returns><c>true</c> if the file was successfully removed, <c>false</c> otherwise</returns>
        bool RemoveFile(Guid id);
    }
}
