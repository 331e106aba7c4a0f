using Bentley.ConnectCoreLibs.Providers.Abstractions.ConnectedContextModels;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Interfaces
{
    /// <summary>
    /// The File provider interface.
    /// </summary>
    public interface IFileProvider : IBaseProvider
    {
        /// <summary>
        /// Create a new <see cref="ConnectedContextModels.File"/> in a project
        /// </summary>
        /// <param name="projectId">
        /// The project id.
        /// </param>
        /// <param name="parentFolderId">
        /// The parent folder id.
        /// </param>
        /// <param name="file">
        /// The ConnectedContextModels.File to be created.
        /// </param>
        /// <param name="requestOptions">
        /// The request options.
        /// </param>
        /// <returns>
        /// The <see cref="Task"/>.
        /// </returns>
        Task<File> CreateFileAsync(string projectId, string parentFolderId, File file, RequestOptions<File> requestOptions = null);

        /// <summary>
        /// Gets an existing <see cref="ConnectedContextModels.File"/> in a project
        /// </summary>
        /// <param name="projectId">
        /// The project id.
        /// </param>
        /// <param name="fileId">
        /// The file id.
        /// </param>
        /// <param name="requestOptions">
        /// The request options.
        /// </param>
        /// <returns>
        /// The <see cref="Task"/>.
        /// </returns>
        Task<File> GetFileAsync(string projectId, string fileId, RequestOptions<File> requestOptions = null);

        /// <summary>
        /// Get folder children files
        /// </summary>
        /// <param name="projectId">
        /// The project id.
        /// </param>
        /// <param name="folderId">
        /// The folder's id.
        /// </param>
        /// <param name="requestOptions">
        /// The request options.
        /// </param>
        /// <returns>
        /// collection of <see cref="File"/>.
        /// </returns>
        Task<IEnumerable<File>> GetFolderChildrenFilesAsync(string projectId, string folderId, RequestOptions<File> requestOptions = null);

        /// <summary>
        /// Updates an existing <see cref="ConnectedContextModels.File"/> in a project
        /// </summary>
        /// <param name="projectId">
        /// The project id.
        /// </param>
        /// <param name="file">
        /// The ConnectedContextModels.File to be updated
        /// </param>
        /// <param name="requestOptions">
        /// The request options.
        /// </param>
        /// <returns>
        /// The <see cref="Task"/>.
        /// </returns>
        Task<File> UpdateFileAsync(string projectId, File file, RequestOptions<File> requestOptions = null);

        /// <summary>
        /// The delete file async.
        /// </summary>
        /// <param name="projectId">
        /// The project id.
        /// </param>
        /// <param name="fileId">
        /// The file id.
        /// </param>
        /// <param name="requestOptions">
        /// The request options.
        /// </param>
        /// <returns>
        /// The <see cref="Task"/>.
        /// </returns>
        Task<File> DeleteFileAsync(string projectId, string fileId, RequestOptions<File> requestOptions = null);
    }
}
