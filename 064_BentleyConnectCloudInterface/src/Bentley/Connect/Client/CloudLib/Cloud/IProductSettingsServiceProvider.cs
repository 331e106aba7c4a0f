using Bentley.Cloud.ThickClient.Util;
using System;
using Bentley.Connect.Cloud.Interface;
using System.Threading.Tasks;
using System.Runtime.InteropServices;

namespace Bentley.Connect.Client.CloudLib.Cloud
{
    /// <summary>
    /// Provides the ProductSettings Service connect-SettingsService in IMSWS.
    /// </summary>

    [ComVisible(true), InterfaceType(ComInterfaceType.InterfaceIsDual)]
    public interface IProductSettingsServiceProvider : ICloudServiceConnector, IDisposable
    {
        /// <summary>
        /// To get Global Setting
        /// </summary>
        /// <typeparam name="T">Type of the instance properties</typeparam>
        /// <param name="appId">AppId of Instance</param>
        /// <param name="name">Name of Instance</param>
        /// <param name="nameSpace">Namespace of Instance</param>
        /// <returns>Deserialized Instance</returns>
        Task<SettingsServiceResponse<T>> GetGlobalSettingsFromPRDSS<T>(string appId, string name, string nameSpace);

        /// <summary>
        /// To get Organisation Setting
        /// </summary>
        /// <typeparam name="T">Type of the instance properties</typeparam>
        /// <param name="appId">AppId of Instance</param>
        /// <param name="name">Name of Instance</param>
        /// <param name="nameSpace">Namespace of Instance</param>
        /// <returns>Deserialized Instance</returns>
        Task<SettingsServiceResponse<T>> GetOrgSettingsFromPRDSS<T>(string appId, string name, string nameSpace);

    }
}
