using Bentley.ConnectCoreLibs.Providers.Abstractions.Models.SettingsService;
using System;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    /// <summary>
    /// SettingsService URL Provider
    /// </summary>
    public interface ISettingsServiceUrlProvider
    {
        /// <summary>
        /// Gets a URL with context level settings. Used mostly for direct sharepoint calls or advanced, specific, url calls. Only gets settings for the user making the call.
        /// </summary>
        /// <param name="contextId">The context ID</param>
        /// <param name="type">The type.</param>
        /// <param name="name">The name of the setting to get.</param>
        /// <param name="nameSpace">The namespace of the setting to get.</param>
        /// <returns>A URL</returns>
        Task<Uri> GetContextUserUrl(string contextId, SettingType type, string name = null, string nameSpace = null);

        /// <summary>
        /// Gets a URL with context level settings with the provided iModelId. Used mostly for direct sharepoint calls or advanced, specific, url calls. Only gets settings for the user making the call.
        /// </summary>
        /// <param name="contextId">The context ID</param>
        /// <param name="iModelId">The iModel ID to get the setting from.</param>
        /// <param name="type">The type.</param>
        /// <param name="name">The name of the setting to get.</param>
        /// <param name="nameSpace">The namespace of the setting to get.</param>
        Task<Uri> GetContextiModelUserUrl(string contextId, string iModelId, SettingType type, string name = null, string nameSpace = null);

        /// <summary>
        /// Gets a URL with application level settings. Used mostly for direct sharepoint calls or advanced, specific, url calls. Only gets settings for the user making the call.
        /// </summary>
        /// <param name="appId">The application ID</param>
        /// <param name="type">The type.</param>
        /// <param name="name">The name of the setting to get.</param>
        /// <param name="nameSpace">The namespace of the setting to get.</param>
        /// <returns>A URL</returns>
        Task<Uri> GetApplicationUserUrl(string appId, SettingType type, string name = null, string nameSpace = null);

        /// <summary>
        /// Gets a URL with application and context level settings. Used mostly for direct sharepoint calls or advanced, specific, url calls. Only gets settings for the user making the call.
        /// </summary>
        /// <param name="appId">The application ID</param>
        /// <param name="contextId">The context ID</param>
        /// <param name="type">The type.</param>
        /// <param name="name">The name of the setting to get.</param>
        /// <param name="nameSpace">The namespace of the setting to get.</param>
        /// <returns>A URL</returns>
        Task<Uri> GetApplicationContextUserUrl(string appId, string contextId, SettingType type, string name = null, string nameSpace = null);

        /// <summary>
        /// Gets a URL with application and context level settings with the provided iModelId. Used mostly for direct sharepoint calls or advanced, specific, url calls. Only gets settings for the user making the call.
        /// </summary>
        /// <param name="appId">The application ID</param>
        /// <param name="contextId">The context ID</param>
        /// <param name="iModelId">The iModel ID to get the setting from.</param>
        /// <param name="type">The type.</param>
        /// <param name="name">The name of the setting to get.</param>
        /// <param name="nameSpace">The namespace of the setting to get.</param>
        Task<Uri> GetApplicationContextiModelUserUrl(string appId, string contextId, string iModelId, SettingType type, string name = null, string nameSpace = null);

        /// <summary>
        /// Gets a URL with context level settings. Used mostly for direct sharepoint calls or advanced, specific, url calls.
        /// </summary>
        /// <param name="contextId">The context ID</param>        
        /// <param name="type">The type.</param>
        /// <param name="name">The name of the setting to get.</param>
        /// <param name="nameSpace">The namespace of the setting to get.</param>
        /// <returns>A URL</returns>
        Task<Uri> GetContextUrl(string contextId, SettingType type, string name = null, string nameSpace = null);

        /// <summary>
        /// Gets a URL with context level settings with the provided iModelId. Used mostly for direct sharepoint calls or advanced, specific, url calls.
        /// </summary>
        /// <param name="contextId">The context ID</param>
        /// <param name="iModelId">The iModel ID to get the setting from.</param>
        /// <param name="type">The type.</param>
        /// <param name="name">The name of the setting to get.</param>
        /// <param name="nameSpace">The namespace of the setting to get.</param>
        Task<Uri> GetContextiModelUrl(string contextId, string iModelId, SettingType type, string name = null, string nameSpace = null);

        /// <summary>
        /// Gets a URL with application level settings. Used mostly for direct sharepoint calls or advanced, specific, url calls.
        /// </summary>
        /// <param name="appId">The application ID</param>
        /// <param name="type">The type.</param>
        /// <param name="name">The name of the setting to get.</param>
        /// <param name="nameSpace">The namespace of the setting to get.</param>
        /// <returns>A URL</returns>
        Task<Uri> GetApplicationUrl(string appId, SettingType type, string name = null, string nameSpace = null);

        /// <summary>
        /// Gets a URL with application and context level settings. Used mostly for direct sharepoint calls or advanced, specific, url calls.
        /// </summary>
        /// <param name="appId">The application ID</param>
        /// <param name="contextId">The context ID</param>
        /// <param name="type">The type.</param>
        /// <param name="name">The name of the setting to get.</param>
        /// <param name="nameSpace">The namespace of the setting to get.</param>
        /// <returns>A URL</returns>
        Task<Uri> GetApplicationContextUrl(string appId, string contextId, SettingType type, string name = null, string nameSpace = null);

        /// <summary>
        /// Gets a URL with application and context level settings with the provided iModelId. Used mostly for direct sharepoint calls or advanced, specific, url calls.
        /// </summary>
        /// <param name="appId">The application ID</param>
        /// <param name="contextId">The context ID</param>
        /// <param name="iModelId">The iModel ID to get the setting from.</param>
        /// <param name="type">The type.</param>
        /// <param name="name">The name of the setting to get.</param>
        /// <param name="nameSpace">The namespace of the setting to get.</param>
        Task<Uri> GetApplicationContextiModelUrl(string appId, string contextId, string iModelId, SettingType type, string name = null, string nameSpace = null);
    }
}
