/*
 * Declares asynchronous create, list, update and delete calls for content inside a project share.
 * Every call is generic over a content type that is a repository entity, exposes the share
 * properties and has a parameterless constructor, and each takes the project id plus optional
 * request options typed to that same content.
 */
using Bentley.REST.Yarc.Interfaces;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    /// <summary>
    /// The IProjectShare interface.
    /// </summary>
    public interface IProjectShareProvider : IBaseProvider
    {
        /// <summary>
        /// Adds content beneath the folder given by parentFolderId; includeInstanceId is an opt-in
        /// flag that defaults to false.
        /// </summary>
        Task<TContent> CreateContentAsync<TContent>(string projectId, string parentFolderId, TContent content, RequestOptions<TContent> requestOptions = null, bool includeInstanceId = false) 
            where TContent : class, IWsgRepositoryEntity, IProjectShareContext, new();

        /// <summary>
        /// Takes no parent folder, unlike CreateContentAsync.
        /// </summary>
        Task<TContent> CreateRootContentAsync<TContent>(string projectId, TContent content, RequestOptions<TContent> requestOptions = null) 
            where TContent : class, IWsgRepositoryEntity, IProjectShareContext, new();

        /// <summary>
        /// Yields the children of one folder as a sequence.
        /// </summary>
        Task<IEnumerable<TContent>> GetFolderChildrenContentAsync<TContent>(string projectId, string folderId, RequestOptions<TContent> requestOptions = null) 
            where TContent : class, IWsgRepositoryEntity, IProjectShareContext, new();

        /// <summary>
        /// Takes no folder or item id, so the content object itself must identify the item.
        /// </summary>
        Task<TContent> UpdateContentAsync<TContent>(string projectId, TContent content, RequestOptions<TContent> requestOptions = null) 
            where TContent : class, IWsgRepositoryEntity, IProjectShareContext, new();

        /// <summary>
        /// Removes by fileId and still returns a TContent.
        /// </summary>
        Task<TContent> DeleteContentAsync<TContent>(string projectId, string fileId, RequestOptions<TContent> requestOptions = null) 
            where TContent : class, IWsgRepositoryEntity, IProjectShareContext, new();
    }
}
