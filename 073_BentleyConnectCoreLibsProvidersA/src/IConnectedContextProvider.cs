using Bentley.REST.Yarc.Interfaces;
using Bentley.REST.Yarc.Predefined;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    /// <summary>
    /// Interface for connected context provider.
    /// </summary>
    public interface IConnectedContextProvider : IBaseProvider
    {
        /// <summary>
        /// Returns one context with specified InstanceId.
        /// </summary>
        /// <param name="instanceId">InstanceId of the Context that is returned.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>The context matching the specified InstanceId</returns>
        Task<TContext> GetContextByIdAsync<TContext>(string instanceId, RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Returns context's instance <see cref="TContext">container</see> that contains requested <see cref="TRelatedContext">RelatedInstance</see> with the specified InstanceId.
        /// </summary>
        /// <param name="instanceId">InstanceId of the related context that is requested to be returned.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>The parent context that contains the the requested <see cref="TRelatedContext">RelatedInstance</see> matching the specified InstanceId</returns>
        Task<TContext> GetContextByIdAsync<TContext, TRelatedContext>(string instanceId, RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new()
                                                                        where TRelatedContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Returns the count of all contexts of the type <see cref="TContext"/> in user's organization.
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns><see cref="InstanceCount">Count of the Contexts that user can access.</returns>
        /// <exception cref="LocalizedException">When the request is not successful or there is no valid response from the API</exception>
        Task<InstanceCount> GetContextsCountAsync<TContext>(RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Returns all contexts of the type <see cref="TContext"/> in user's organization.
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns><see cref="IConnectedContext">Array of contexts that user can access.</returns>
        /// <exception cref="LocalizedException">When the request is not successful or there is no valid response from the API</exception>
        Task<IEnumerable<TContext>> GetContextsAsync<TContext>(RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Returns all contexts <see cref="TContext">container</see> that contains requested <see cref="TRelatedContext">RelatedInstance</see> of the type <see cref="TContext"/> in user's organization.
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns><see cref="IConnectedContext">Array of parent contexts  that contains the the requested <see cref="TRelatedContext">RelatedInstance</see> that user can access and of the type <see cref="TContext"/> specified.
        /// </returns>
        /// <exception cref="LocalizedException">When the request is not successful or there is no valid response from the API</exception>
        Task<IEnumerable<TContext>> GetContextsAsync<TContext, TRelatedContext>(RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new()
                                                                                   where TRelatedContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Returns all contexts with the ultimate reference id in the specified <paramref name="ultiamteRefIds"/> list.
        /// When sent the -1 as an ultimate reference id in the list, all contexts will be returned.
        /// </summary>
        /// <param name="ultiamteRefIds">List of ultimate reference ids used to search for </param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns><see cref="IConnectedContext">Array of contexts that user can access and that have their ultimate reference id in the specified list</returns>
        /// <exception cref="LocalizedException">When the request is not successful or there is no valid response from the API</exception>
        Task<IEnumerable<TContext>> GetContextsByUltimateRefIdsAsync<TContext>(IList<string> ultiamteRefIds, RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Returns all contexts of the type <see cref="TContext"/> in user's organization with <see cref="GetMyContextsAsync{TContext}"/> relationship.
        /// </summary>
        /// <param name="activeOnly">Sets whether to return only active MRU</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns><see cref="IConnectedContext">Array of contexts in user's organization with <see cref="GetMyContextsAsync{TContext}"/> relationship.</returns>
        /// <exception cref="LocalizedException">When the request is not successful or there is no valid response from the API</exception>
        Task<IEnumerable<TContext>> GetMyContextsAsync<TContext>(bool activeOnly, RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Returns all contexts <see cref="TContext">container</see> that contains requested <see cref="TRelatedContext">RelatedInstance</see> of the type <see cref="TContext"/> in user's organization with <see cref="GetMyContextsAsync{TContext}"/> relationship.
        /// </summary>
        /// <param name="activeOnly">Sets whether to return only active MRU</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns><see cref="IConnectedContext">Array of contexts <see cref="TContext">container</see> that contains requested <see cref="TRelatedContext">RelatedInstance</see> in user's organization with <see cref="GetMyContextsAsync{TContext}"/> relationship.</returns>
        /// <exception cref="LocalizedException">When the request is not successful or there is no valid response from the API</exception>
        Task<IEnumerable<TContext>> GetMyContextsAsync<TContext, TRelatedContext>(bool activeOnly, RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new()
                                                                                      where TRelatedContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Returns all contexts of the type <see cref="TContext"/> that user has recently accessed.
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns><see cref="IConnectedContext">Array of contexts user has accessed recently with type of <see cref="TContext"/>.</returns>
        /// <exception cref="LocalizedException">When the request is not successful or there is no valid response from the API</exception>
        Task<IEnumerable<TContext>> GetMruContextsAsync<TContext>(RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Returns all contexts of the type <see cref="TContext"/> recently modified/accessed by the user with additional input for $filter query option
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <param name="additionToFilter">Additional expression for the $filter query option.</param>
        Task<IEnumerable<TContext>> GetMruContextsWithExtendedODataFilterAsync<TContext>(RequestOptions<TContext> requestOptions = null, string additionToFilter = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Returns all contexts <see cref="TContext">container</see> that contains requested <see cref="TRelatedContext">RelatedInstance</see> that user has recently accessed.
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns><see cref="IConnectedContext">Array of contexts <see cref="TContext">container</see> that contains requested <see cref="TRelatedContext">RelatedInstance</see> user has accessed recently.</returns>
        /// <exception cref="LocalizedException">When the request is not successful or there is no valid response from the API</exception>
        Task<IEnumerable<TContext>> GetMruContextsAsync<TContext, TRelatedContext>(RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new()
                                                                                      where TRelatedContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Returns all contexts of the type <see cref="TContext"/> which user has marked as favorite.
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns><see cref="IConnectedContext">Array of contexts that user marked as favorite.</returns>
        /// <exception cref="LocalizedException">When the request is not successful or there is no valid response from the API</exception>
        Task<IEnumerable<TContext>> GetFavoriteContextsAsync<TContext>(RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Returns all contexts <see cref="TContext">container</see> that contains requested <see cref="TRelatedContext">RelatedInstance</see> which user has marked as favorite.
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns><see cref="IConnectedContext">Array of contexts <see cref="TContext">container</see> that contains requested  <see cref="TRelatedContext">RelatedInstance</see> that user marked as favorite.</returns>
        /// <exception cref="LocalizedException">When the request is not successful or there is no valid response from the API</exception>
        Task<IEnumerable<TContext>> GetFavoriteContextsAsync<TContext, TRelatedContext>(RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new()
                                                                                          where TRelatedContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Returns all instanceId of contexts of the type <see cref="TContext"/> which user has marked as favorite.
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>HashSet of instancesIds of all Contexts of the type <see cref="TContext"/>strings that represent instance id's of
        /// contexts that user marked as favorite.</returns>
        /// <exception cref="LocalizedException">When the request is not successful or there is no valid response from the API</exception>
        Task<HashSet<string>> GetFavoriteContextIdsAsync<TContext>(RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Returns specified number of contexts with type of <see cref="TContext"/> that match the properties of search string.
        /// </summary>
        /// <param name="maxMatch">Maximum number of contexts to return</param>
        /// <param name="searchString">Search string used for context lookup. Valid values are number and name.</param>
        /// <param name="includeInactive">Determines whether the inactive contexts will be included in results.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns><see cref="IConnectedContext">Array of contexts that match the specified type of <see cref="TContext"/> and the properties of search string.</returns>
        Task<IEnumerable<TContext>> SearchContextsAsync<TContext>(int maxMatch, string searchString, bool includeInactive, RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Returns specified number of contexts with type of <see cref="TContext"/> <see cref="TContext">container</see> that contains requested <see cref="TRelatedContext">RelatedInstance</see>  that match the properties of search string.
        /// </summary>
        /// <param name="maxMatch">Maximum number of contexts to return</param>
        /// <param name="searchString">Search string used for context lookup. Valid values are number and name.</param>
        /// <param name="includeInactive">Determines whether the inactive contexts will be included in results.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns><see cref="IConnectedContext">Array of contexts <see cref="TContext">container</see> that contains requested <see cref="TRelatedContext">RelatedInstance</see> that match the specified type and the properties of search string.</returns>
        Task<IEnumerable<TContext>> SearchContextsAsync<TContext, TRelatedContext>(int maxMatch, string searchString, bool includeInactive, RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new()
                                                                                                                                                                                                where TRelatedContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Returns the count of all contexts of type <see cref="TContext"/> that match the properties of search string.
        /// </summary>
        /// <param name="searchString">Search string used for context lookup. Valid values are number and name.</param>
        /// <param name="includeInactive">Determines whether the inactive contexts will be included in results.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns><see cref="InstanceCount">Count of all contexts that match the specified type and the properties of search string.</returns>
        /// <exception cref="LocalizedException">When the request is not successful or there is no valid response from the API</exception>
        Task<InstanceCount> SearchContextsCountAsync<TContext>(string searchString, bool includeInactive, RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Create a new context of the specified type and returns it.
        /// </summary>
        /// <param name="context">Context to be created.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns><see cref="IConnectedContext">Instance to created context.</returns>
        /// <exception cref="LocalizedException">When the request is not successful or there is no valid response from the API</exception>
        Task<TContext> CreateContextAsync<TContext>(TContext context, RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Updates a context of the specified type.
        /// </summary>
        /// <param name="context">The context to be updated.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns><see cref="IConnectedContext">Updated context.</returns>
        /// <exception cref="LocalizedException">When the request is not successful or there is no valid response from the API</exception>
        Task<TContext> UpdateContextAsync<TContext>(TContext context, RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Permanently deletes the context of the specified type.
        /// </summary>
        /// <param name="instanceId">InstanceId of the context to be deleted.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <exception cref="LocalizedException">When the request is not successful or there is no valid response from the API</exception>
        Task<TContext> DeleteContextAsync<TContext>(string instanceId, RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Returns all contexts with InstanceIds specified in the input list of InstanceIds
        /// </summary>
        /// <param name="instanceIds">List of InstanceIds to be searched for among contexts.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns><see cref="IConnectedContext">All the contexts with InstanceIds in the input list.</returns>
        Task<IEnumerable<TContext>> GetContextsWithIdsInAsync<TContext>(IList<string> instanceIds, RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Allows user to check if context is in his org or not and lets him share the context into his org.
        /// </summary>
        /// <param name="instanceId">InstanceId of the Context.</param>
        /// <param name="ultimateRefId">Organization guid of user.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>True if context is in users org.</returns>
        Task<bool> IsContextInUsersOrg<TContext>(string instanceId, string ultimateRefId, RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Getting the first context by property
        /// </summary>
        /// <param name="property">The context property used for filtering</param>
        /// <param name="value">The value of the property for filtering</param>
        /// <param name="selectOnlyId">True if you want to return only the instanceId in the context</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>Returns first contexts found matching the filter</returns>
        Task<TContext> GetFirstContextByProperty<TContext>(string property, string value, bool selectOnlyId = false, RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Determines whether this instance has mru contexts in his profile.
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>True if he has any MRU contexts</returns>
        Task<bool> HasMruContextAsync<TContext>(RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Determines whether this instance has his contexts in his profile.
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>True if user has any of his contexts</returns>
        Task<bool> HasMyContextAsync<TContext>(RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Determines whether this instance has favorite contexts in his profile.
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>True if user has favorite contexts</returns>
        Task<bool> HasFavoriteContextAsync<TContext>(RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Determines whether this instance has at least one context in his Organization
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>
        /// True if user has access to some contexts
        /// </returns>
        Task<bool> HasContextInOrganization<TContext>(RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Sets a context to be a favorite context in Users profile. Adding a context which is already favorite will have no effect on that context nor its order in favorite contexts list.
        /// </summary>
        /// <param name="instanceId">InstanceId of the context. InstanceId is required.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>The favorite context</returns>
        Task<TContext> SetFavoriteContextAsync<TContext>(string instanceId, RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Removes a context from user profile's favorites list.
        /// </summary>
        /// <param name="instanceId">InstanceId of the context. If the instanceId is null, then all contexts favorited by the user will be removed and empty context object will be returned.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>A favorite context that is removed.</returns>
        Task<TContext> RemoveFavoriteContextAsync<TContext>(string instanceId, RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();

        /// <summary>
        /// Sets an context to be the most recently accessed context in Users profile.
        /// </summary>
        /// <param name="instanceId">InstanceId of the context. If the instanceId is null, then all contexts accessed by the user will be removed and empty context object will be returned.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>An Context the user recently accessed</returns>
        Task<TContext> SetMruContextAsync<TContext>(string instanceId, RequestOptions<TContext> requestOptions = null) where TContext : class, IConnectedContext, IWsgRepositoryEntity, new();
    }
}
