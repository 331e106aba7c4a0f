using Bentley.ConnectCoreLibs.Providers.Abstractions.Models.ConnectedContext;
using Bentley.REST.Yarc.Predefined;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    public interface IAssetProvider : IBaseProvider
    {
        /// <summary>
        /// Returns one asset with specified InstanceId.
        /// </summary>
        /// <param name="instanceId">InstanceId of the asset that is returned.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>The asset matching the specified InstanceId</returns>
        Task<Asset> GetAssetByIdAsync(string instanceId, RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Returns all assets with InstanceIds specified in the input list of InstanceIds
        /// </summary>
        /// <param name="instanceIds">List of InstanceIds to be searched for among assets.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>All the assets with InstanceIds in the input list.</returns>
        Task<IEnumerable<Asset>> GetAssetsWithIdsInAsync(IList<string> instanceIds, RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Returns the count of all assets in user's organization, including assets shared from other organizations.
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>Count of the assets that user can access.</returns>
        /// <exception cref="LocalizedException">When the request is not successful or there is no valid response from the API</exception>
        Task<InstanceCount> GetAssetsCountAsync(RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Returns all assets in user's organization, including assets shared from other organizations.
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>Array of assets that user can access.</returns>
        /// <exception cref="LocalizedException">When the request is not successful or there is no valid response from the API</exception>
        Task<IEnumerable<Asset>> GetAssetsAsync(RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Returns all active assets in users organization, sorted according to most recently accessed.
        /// </summary>
        /// <param name="activeOnly">Sets whether to return only active MRU</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>Array of assets sorted according to most recently accessed.</returns>
        /// <exception cref="ArgumentException">If the response does not have have a valid MyAssets relationship</exception>
        Task<IEnumerable<Asset>> GetMyAssetsAsync(bool activeOnly, RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Sets an asset to be the most recently accessed asset in Users profile.
        /// </summary>
        /// <param name="instanceId">InstanceId of the asset. If the instanceId is null, then all assets accessed by the user will be removed and empty Asset object will be returned.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>An Asset the user recently accessed</returns>
        /// <exception cref="ArgumentException">If the response does not have have a valid Asset</exception>
        Task<Asset> SetMruAssetAsync(string instanceId, RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Returns list of assets sorted according to the time it was most recently accessed as specified in RequestOptions/QueryOptions/Top
        /// or in settings for the product or capability with Top as a key.
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>List of assets that user accessed recently.</returns>
        /// <exception cref="ArgumentException">If the response does not have have a valid MRU Asset relationship</exception>
        Task<IEnumerable<Asset>> GetMruAssetsAsync(RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Returns all assets which user has marked as favorite.
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>Array of assets that user marked as favorite.</returns>
        /// <exception cref="ArgumentException">If the response does not have have a valid MyFavoriteHasAsset relationship</exception>
        Task<IEnumerable<Asset>> GetFavoriteAssetsAsync(RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Sets an asset to be a favorite asset in Users profile. Adding an asset which is already favorite will have no effect on that asset nor its order in favorite assets list.
        /// </summary>
        /// <param name="instanceId">InstanceId of the asset. InstanceId is required.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>The favorite Asset</returns>
        Task<Asset> SetFavoriteAssetAsync(string instanceId, RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Removes an asset from user profile's favorites list.
        /// </summary>
        /// <param name="instanceId">InstanceId of the asset. If the instanceId is null, then all assets favorited by the user will be removed and empty Asset object will be returned.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>A favorite asset that is removed.</returns>
        /// <exception cref="ArgumentException">If the response does not have have a valid MyFavoriteHasAsset relationship</exception>
        Task<Asset> RemoveFavoriteAssetAsync(string instanceId, RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Return all favorite asset instance ids.
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>HashSet of all instance ids</returns>
        Task<HashSet<string>> GetFavoriteAssetIdsAsync(RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Returns specified number of assets that match the properties of search string.
        /// </summary>
        /// <param name="maxMatch">Maximum number of assets to return</param>
        /// <param name="searchString">Search string used for asset lookup. Valid values are number and name.</param>
        /// <param name="includeInactive">Determines whether the inactive assets will be included in results.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>Array of assets that match the properties of search string.</returns>
        /// <exception cref="LocalizedException">When the request is not successful or there is no valid response from the API</exception>
        Task<IEnumerable<Asset>> SearchAssetsAsync(int maxMatch, string searchString, bool includeInactive, RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Returns the count of all assets that match the properties of search string.
        /// </summary>
        /// <param name="searchString">Search string used for asset lookup. Valid values are number and name.</param>
        /// <param name="includeInactive">Determines whether the inactive assets will be included in results.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>Count of all assets that match the properties of search string.</returns>
        /// <exception cref="LocalizedException">When the request is not successful or there is no valid response from the API</exception>
        Task<InstanceCount> SearchAssetsCountAsync(string searchString, bool includeInactive, RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Create a new asset and returns it.
        /// </summary>
        /// <param name="asset">Asset to be created.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>Instance to created Asset.</returns>
        /// <exception cref="ArgumentException">If the asset has no assetId</exception>
        Task<Asset> CreateAssetAsync(Asset asset, RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Updates and asset
        /// </summary>
        /// <param name="asset">The asset to be updated.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>Updated asset.</returns>
        /// <exception cref="ArgumentException">If the asset has no assetId</exception>
        /// <exception cref="LocalizedException">When the this method fails</exception>
        Task<Asset> UpdateAssetAsync(Asset asset, RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Permanently deletes the asset.
        /// </summary>
        /// <param name="instanceId">InstanceId of the asset to be deleted.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>The deleted asset.</returns>
        /// <exception cref="ArgumentException">If the asset has no assetId</exception>
        Task<Asset> DeleteAssetAsync(string instanceId, RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Allows user to check if asset is in his org or not and lets him share the asset into his org.
        /// </summary>
        /// <param name="instanceId">InstanceId of the Asset.</param>
        /// <param name="ultimateRefId">Organization guid of user.</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>True if asset is in users org.</returns>
        Task<bool> IsAssetInUsersOrg(string instanceId, string ultimateRefId, RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Getting the first asset by property
        /// </summary>
        /// <param name="property">The asset property used for filtering</param>
        /// <param name="value">The value of the property for filtering</param>
        /// <param name="selectOnlyId">True if you want to return only the instanceId in the Asset</param>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>Returns first asset found matching the filter</returns>
        Task<Asset> GetFirstAssetByProperty(string property, string value, bool selectOnlyId = false, RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Determines whether this instance has mru assets in his profile.
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>True if he has any MRU assets</returns>
        Task<bool> HasMruAssetAsync(RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Determines whether this instance has his assets in his profile.
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>True if user has any of his assets</returns>
        Task<bool> HasMyAssetAsync(RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Determines whether this instance has favorite assets.
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>
        /// True if user has favorite asset
        /// </returns>
        Task<bool> HasFavoriteAssetAsync(RequestOptions<Asset> requestOptions = null);

        /// <summary>
        /// Determines whether this instance has at least one asset in his Organization
        /// </summary>
        /// <param name="requestOptions">Optional RequestOptions for queries.</param>
        /// <returns>
        /// True if user has access to some assets
        /// </returns>
        Task<bool> HasAssetInOrganization(RequestOptions<Asset> requestOptions = null);
    }
}
