using Bentley.ConnectCoreLibs.Providers.Abstractions.Models.ConnectedContext;
using Bentley.REST.Yarc.Predefined;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    /// <summary>
    /// The ProjectProvider interface.
    /// </summary>
    public interface IProjectProvider : IBaseProvider
    {
        Task<Project> GetProjectByIdAsync(string instanceId, RequestOptions<Project> requestOptions = null);

        Task<Project> GetProjectByIdWithAssetAsync(string instanceId, RequestOptions<Project> requestOptions = null);

        Task<InstanceCount> GetProjectsCountAsync(RequestOptions<Project> requestOptions = null);

        Task<IEnumerable<Project>> GetProjectsAsync(RequestOptions<Project> requestOptions = null);
        Task<IEnumerable<Project>> GetProjectsWithAssetsAsync(RequestOptions<Project> requestOptions = null);

        Task<IEnumerable<Project>> GetMyProjectsAsync(bool activeOnly, RequestOptions<Project> requestOptions = null);

        Task<IEnumerable<Project>> GetMyProjectsWithAssetsAsync(bool activeOnly, RequestOptions<Project> requestOptions = null);

        Task<IEnumerable<Project>> GetMruProjectsAsync(RequestOptions<Project> requestOptions = null);

        /// <summary>
        /// Get the combined result using the OData filtering extension language, from both Mru and My Projects, there
        /// is a hard limit of 100 items, due to the query count.
        /// </summary>
        /// <param name="requestOptions">The request options.</param>
        /// <param name="additionToFilter">The additional filter to Mru and My Project, if more complex filtering is needed, use the requestOptions.ODataUri instead. []</param>
        /// <returns>IEnumerable&lt;Project&gt;.</returns>
        Task<IEnumerable<Project>> GetMruContextsWithExtendedODataFilterAsync(RequestOptions<Project> requestOptions = null, string additionToFilter = null);


        Task<IEnumerable<Project>> GetMruProjectsWithAssetsAsync(RequestOptions<Project> requestOptions = null);

        Task<IEnumerable<Project>> GetFavoriteProjectsAsync(RequestOptions<Project> requestOptions = null);

        Task<IEnumerable<Project>> GetFavoriteProjectsWithAssetsAsync(RequestOptions<Project> requestOptions = null);

        Task<HashSet<string>> GetFavoriteProjectIdsAsync(RequestOptions<Project> requestOptions = null);

        Task<IEnumerable<Project>> SearchProjectsAsync(int maxMatch, string searchString, bool includeInactive, RequestOptions<Project> requestOptions = null);

        Task<IEnumerable<Project>> SearchProjectsWithAssetsAsync(int maxMatch, string searchString, bool includeInactive, RequestOptions<Project> requestOptions = null);

        Task<InstanceCount> SearchProjectsCountAsync(string searchString, bool includeInactive, RequestOptions<Project> requestOptions = null);

        Task<Project> CreateProjectAsync(Project project, RequestOptions<Project> requestOptions = null);

        Task<Project> UpdateProjectAsync(Project project, RequestOptions<Project> requestOptions = null);

        Task<Project> DeleteProjectAsync(string instanceId, RequestOptions<Project> requestOptions = null);
        Task<IEnumerable<Project>> GetProjectsWithIdsInAsync(IList<string> instanceIds, RequestOptions<Project> requestOptions = null);

        /// <summary>
        /// This does a call to IMS to check if the project belongs to the user organization
        /// </summary>
        /// <param name="instanceId">The project instanceId</param>
        /// <param name="ultimateRefId">The organization Id</param>
        /// <returns>True if the provided project apparently belongs to the user organization</returns>
        Task<bool> IsProjectInUsersOrg(string instanceId, string ultimateRefId, RequestOptions<Project> requestOptions = null);

        Task<Project> GetFirstProjectByProperty(string property, string value, bool selectOnlyId = false, RequestOptions<Project> requestOptions = null);

        Task<bool> HasMruProjectAsync(RequestOptions<Project> requestOptions = null);
        
        Task<bool> HasMyProjectAsync(RequestOptions<Project> requestOptions = null);

        Task<bool> HasFavoriteProjectAsync(RequestOptions<Project> requestOptions = null);

        /// <summary>
        /// A faster alternative to that call GetProjects() where we are only checking a subset of project to find the one that the user belongs to its organization
        /// Note: We use  OData query to get only the first Active project that belong to user's Organization. We are not taking in account the Inactive Project.
        /// </summary>
        Task<bool> HasProjectInOrganization(RequestOptions<Project> requestOptions = null);

        Task<Project> SetFavoriteProjectAsync(string instanceId, RequestOptions<Project> requestOptions = null);

        Task<Project> RemoveFavoriteProjectAsync(string instanceId, RequestOptions<Project> requestOptions = null);

        Task<Project> SetMruProjectAsync(string instanceId, RequestOptions<Project> requestOptions = null);

    }
}
