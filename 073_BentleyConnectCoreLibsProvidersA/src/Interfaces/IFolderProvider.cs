using Bentley.ConnectCoreLibs.Providers.Abstractions.ConnectedContextModels;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Interfaces
{
    /// <summary>
    /// The Folder provider interface
    /// </summary>
    public interface IFolderProvider : IBaseProvider
    {
        /// <summary>
        /// The create root folder async.
        /// </summary>
        /// <param name="projectId">The project id.</param>
        /// <param name="requestOptions">The request options.</param>
        /// <returns>Folder <see cref="Task"/>.</returns>
        Task<Folder> CreateRootFolderAsync(string projectId, RequestOptions<Folder> requestOptions = null);

        /// <summary>
        /// The create folder async.
        /// </summary>
        /// <param name="projectId">The project id.</param>
        /// <param name="parentFolderId">The parent folder id.</param>
        /// <param name="folder">The folder.</param>
        /// <param name="requestOptions">The request options.</param>
        /// <returns>Folder <see cref="Task"/>.</returns>
        Task<Folder> CreateFolderAsync(string projectId, string parentFolderId,
                                       Folder folder, RequestOptions<Folder> requestOptions = null);

        /// <summary>
        /// The get folder async.
        /// </summary>
        /// <param name="projectId">The project id.</param>
        /// <param name="folderId">The folder id.</param>
        /// <param name="requestOptions">The request options.</param>
        /// <returns>Folder <see cref="Task"/>.</returns>
        Task<Folder> GetFolderAsync(string projectId, string folderId, RequestOptions<Folder> requestOptions = null);

        /// <summary>
        /// The get folder children folders async.
        /// </summary>
        /// <param name="projectId">The project id.</param>
        /// <param name="parentFolderId">The folder id.</param>
        /// <param name="requestOptions">The request options.</param>
        /// <returns>Folder <see cref="Task"/>.</returns>
        Task<IEnumerable<Folder>> GetFolderChildrenFoldersAsync(string projectId, string parentFolderId, RequestOptions<Folder> requestOptions = null);

        /// <summary>
        /// The has root folder async.
        /// </summary>
        /// <param name="projectId">The project id.</param>
        /// <param name="requestOptions">The request options.</param>
        /// <returns>Folder <see cref="Task"/>.</returns>
        Task<bool> HasRootFolderAsync(string projectId, RequestOptions<Folder> requestOptions = null);

        /// <summary>
        /// The update folder async.
        /// </summary>
        /// <param name="projectId">The project id.</param>
        /// <param name="folder">The folder.</param>
        /// <param name="requestOptions">The request options.</param>
        /// <returns>Folder <see cref="Task"/>.</returns>
        Task<Folder> UpdateFolderAsync(string projectId, Folder folder, RequestOptions<Folder> requestOptions = null);

        /// <summary>
        /// The delete folder async.
        /// </summary>
        /// <param name="projectId">The project id.</param>
        /// <param name="fileId">The file id.</param>
        /// <param name="requestOptions">The request options.</param>
        /// <returns>Folder <see cref="Task"/>.</returns>
        Task<Folder> DeleteFolderAsync(string projectId, string fileId, RequestOptions<Folder> requestOptions = null);
    }
}
