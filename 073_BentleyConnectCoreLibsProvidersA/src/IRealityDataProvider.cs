using Bentley.ConnectCoreLibs.Providers.Abstractions.Models.FileAccess;
using Bentley.ConnectCoreLibs.Providers.Abstractions.Models.RealityData;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    /// <summary>
    /// The RealityData interface.
    /// </summary>
    public interface IRealityDataProvider : IBaseProvider
    {
        /// <summary>
        /// Get Reality Data by Id from Context
        /// </summary>
        Task<RealityData> GetRealityDataAsync(string id, string contextId = null, RequestOptions<RealityData> requestOptions = null);

        /// <summary>
        /// Get Reality Datas from Context
        /// </summary>
        Task<IEnumerable<RealityData>> GetRealityDatasAsync(string contextId = null, string filter = null, RequestOptions<RealityData> requestOptions = null);
        
        Task<IEnumerable<RealityData>> GetRelatedRealityDatasAsync(string relatedId, string filter = null, RequestOptions<RealityData> requestOptions = null);

        /// <summary>
        /// Create a Reality Data.
        /// </summary>
        Task<RealityData> CreateRealityDataAsync(RealityData realityData, string contextId = null, RequestOptions<RealityData> requestOptions = null);

        /// <summary>
        /// Update a Reality Data
        /// </summary>
        Task<RealityData> UpdateRealityDataAsync(RealityData realityData, string contextId = null, RequestOptions<RealityData> requestOptions = null);

        /// <summary>
        /// Delete a Reality Data
        /// </summary>
        Task<RealityData> DeleteRealityDataAsync(string id, string contextId = null, RequestOptions<RealityData> requestOptions = null);

        /// <summary>
        /// Get the Shared Access Signature
        /// </summary>
        Task<Uri> GetSasAsync(string id, string contextId = null, bool writeAccess = false, RequestOptions<FileAccessKey> requestOptions = null);

        /// <summary>
        /// Create Relationship between RealityDatas.
        /// </summary>
        Task<RealityDataRelationship> CreateRelationship(RealityDataRelationship relationship, RequestOptions<RealityDataRelationship> requestOptions = null);
      
        /// <summary>
        /// Delete Relationship between RealityDatas.
        /// </summary>
        Task<RealityDataRelationship> DeleteRelationship(RealityDataRelationship relationship, RequestOptions<RealityDataRelationship> requestOptions = null);
    }
}
