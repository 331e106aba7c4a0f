/*
 * Reads data locations, as a full list or one by id, and lets callers clear or query their cache,
 * each reporting the outcome as a bool.
 */
using Bentley.ConnectCoreLibs.Providers.Abstractions.Models.DataLocation;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    public interface IDataLocationProvider
    {
        Task<List<DataLocation>> GetDataLocations();

        Task<DataLocation> GetDataLocation(string dataLocationId);

        Task<bool> ClearDataLocationDataFromCache();

        Task<bool> IsDataLocationCacheEmpty();
    }
}
