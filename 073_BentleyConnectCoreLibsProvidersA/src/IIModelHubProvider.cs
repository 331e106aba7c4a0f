using Bentley.ConnectCoreLibs.Providers.Abstractions.Models.IModel;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    public interface IIModelHubProvider : IBaseProvider
    {
        /// <summary>
        /// Returns the iModel with the matching iModelId and project Id.
        /// </summary>
        /// <param name="iModelId">InstanceId of the iModel that is returned.</param>
        /// <param name="projectId">The id of the project to which the requested iModel belongs.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>The iModel with the matching iModelId and projectId</returns>
        Task<ProjectIModel> GetIModelById(string iModelId, string projectId, RequestOptions<ProjectIModel> requestOptions = null);

        /// <summary>
        /// Returns all iModels for a given project Id.
        /// </summary>
        /// <param name="projectId">The id of the project for which the requested iModels belongs.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>All the iModels with the given project Id.</returns>
        Task<IEnumerable<ProjectIModel>> GetIModels(string projectId, RequestOptions<ProjectIModel> requestOptions = null);

        /// <summary>
        /// Create a new iModel and returns it.
        /// </summary>
        /// <param name="iModel">The iModel to be created.</param>
        /// <param name="projectId">The id of the project to which the created iModel belongs.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>Instance to created iModel.</returns>
        Task<ProjectIModel> CreateIModel(ProjectIModel iModel, string projectId, RequestOptions<ProjectIModel> requestOptions = null);

        /// <summary>
        /// Delete an iModel and returns it.
        /// </summary>
        /// <param name="iModelId">The id of the iModel to be deleted.</param>
        /// <param name="projectId">The id of the project to which the deleted iModel belongs.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>Instance to deleted iModel.</returns>
        Task<ProjectIModel> DeleteIModel(string iModelId, string projectId, RequestOptions<ProjectIModel> requestOptions = null);
    }
}
