using Bentley.ConnectCoreLibs.Providers.Abstractions.Models.SettingsService;
using System.Threading.Tasks;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions
{
    /// <summary>
    /// Settings Service Provider
    /// </summary>
    public interface ISettingsServiceProvider
    {
        #region General Properties

        /// <summary>
        /// If true, will log requests
        /// </summary>
        bool LogBeforeRequest { get; set; }

        /// <summary>
        /// If true, will log errors
        /// </summary>
        bool LogOnFailure { get; set; }

        /// <summary>
        /// If true, will log requests
        /// </summary>
        bool LogAfterRequest { get; set; }

        /// <summary>
        /// SilentFailures if true wil populate the response with error information, instead of throwing
        /// </summary>
        bool SilentFailures { get; set; }
        #endregion

        #region GetSettings

        /// <summary>
        /// Gets all the settings for a specific context
        /// </summary>
        /// <param name="contextId">The context ID</param>
        /// <param name="type">Setting or Configuration</param>
        /// <param name="continuationToken">The continuation token to get remaining values if response was too large.</param>
        /// <returns>GetSettingResponse object</returns>
        Task<GetSettingResponse> GetSettingsForContext(string contextId, SettingType type, string continuationToken = null);

        /// <summary>
        /// Gets all the settings for a specific context
        /// </summary>
        /// <param name="contextId">The context ID</param>
        /// <param name="iModelId">The iModel ID to get settings from.</param>
        /// <param name="type">Setting or Configuration</param>
        /// <param name="continuationToken">The continuation token to get remaining values if response was too large.</param>
        /// <returns>GetSettingResponse object</returns>
        Task<GetSettingResponse> GetSettingsForContextiModel(string contextId, string iModelId, SettingType type, string continuationToken = null);

        /// <summary>
        /// Gets all the settings for a specific application
        /// </summary>
        /// <param name="appId">The application ID</param>
        /// <param name="type">Setting or Configuration</param>
        /// <param name="continuationToken">The continuation token to get remaining values if response was too large.</param>
        /// <returns>GetSettingResponse object</returns>
        Task<GetSettingResponse> GetSettingsForApplication(string appId, SettingType type, string continuationToken = null);

        /// <summary>
        /// Gets all the settings for a specific application and context.
        /// </summary>
        /// <param name="appId">The application ID</param>
        /// <param name="contextId">The context ID</param>
        /// <param name="type">Setting or Configuration</param>
        /// <param name="continuationToken">The continuation token to get remaining values if response was too large.</param>
        /// <returns>GetSettingResponse object</returns>
        Task<GetSettingResponse> GetSettingsForApplicationContext(string appId, string contextId, SettingType type, string continuationToken = null);

        /// <summary>
        /// Gets all the settings for a specific application and context with the provided iModelId.
        /// </summary>
        /// <param name="appId">The application ID</param>
        /// <param name="contextId">The context ID</param>
        /// <param name="iModelId">The iModel ID to get settings on.</param>
        /// <param name="type">Setting or Configuration</param>
        /// <param name="continuationToken">The continuation token to get remaining values if response was too large.</param>
        /// <returns>GetSettingResponse object</returns>
        Task<GetSettingResponse> GetSettingsForApplicationContextiModel(string appId, string contextId, string iModelId, SettingType type, string continuationToken = null);

        /// <summary>
        /// Gets user-only settings for a specific context. Has to be an OIDC token.
        /// </summary>
        /// <param name="contextId">The context ID</param>
        /// <param name="type">Setting or Configuration</param>
        /// <param name="continuationToken">The continuation token to get remaining values if response was too large.</param>
        /// <returns>GetSettingResponse object</returns>
        Task<GetSettingResponse> GetUserSettingsForContext(string contextId, SettingType type, string continuationToken = null);

        /// <summary>
        /// Gets user-only settings for a specific context. Has to be an OIDC token.
        /// </summary>
        /// <param name="contextId">The context ID</param>
        /// <param name="iModelId">The iModel ID to get settings from.</param>
        /// <param name="type">Setting or Configuration</param>
        /// <param name="continuationToken">The continuation token to get remaining values if response was too large.</param>
        /// <returns>GetSettingResponse object</returns>
        Task<GetSettingResponse> GetUserSettingsForContextiModel(string contextId, string iModelId, SettingType type, string continuationToken = null);

        /// <summary>
        /// Gets user-only settings for a specific application. Has to be an OIDC token.
        /// </summary>
        /// <param name="appId">The application ID</param>
        /// <param name="type">Setting or Configuration</param>
        /// <param name="continuationToken">The continuation token to get remaining values if response was too large.</param>
        /// <returns>GetSettingResponse object</returns>
        Task<GetSettingResponse> GetUserSettingsForApplication(string appId, SettingType type, string continuationToken = null);

        /// <summary>
        /// Gets user-only settings for a specific application and context. Has to be an OIDC token.
        /// </summary>
        /// <param name="appId">The application ID</param>
        /// <param name="contextId">The context ID</param>
        /// <param name="type">Setting or Configuration</param>
        /// <param name="continuationToken">The continuation token to get remaining values if response was too large.</param>
        /// <returns>GetSettingResponse object</returns>
        Task<GetSettingResponse> GetUserSettingsForApplicationContext(string appId, string contextId, SettingType type, string continuationToken = null);

        /// <summary>
        /// Gets user-only settings for a specific application and context. Has to be an OIDC token.
        /// </summary>
        /// <param name="appId">The application ID</param>
        /// <param name="contextId">The context ID</param>
        /// <param name="iModelId">The iModel ID.</param>
        /// <param name="type">Setting or Configuration</param>
        /// <param name="continuationToken">The continuation token to get remaining values if response was too large.</param>
        /// <returns>GetSettingResponse object</returns>
        Task<GetSettingResponse> GetUserSettingsForApplicationContextiModel(string appId, string contextId, string iModelId, SettingType type, string continuationToken = null);
        #endregion

        #region GetSetting

        /// <summary>
        /// Gets a specific setting for a specific context
        /// </summary>
        /// <param name="contextId">The context ID</param>
        /// <param name="name">The Identifier for the setting (settingName)</param>
        /// <param name="type">Setting type - Setting or Configuration</param>
        /// <param name="nameSpace">Optional nameSpace identifier</param>
        /// <returns>Setting Service response</returns>
        Task<SettingsServiceResponse> GetSettingForContext(string contextId, string name, SettingType type, string nameSpace = null);

        /// <summary>
        /// Gets a specific setting for a specific context
        /// </summary>
        /// <param name="contextId">The context ID</param>
        /// <param name="iModelId">The iModel ID to get a setting from.</param>
        /// <param name="name">Name of the setting.</param>
        /// <param name="type">Setting Type (Configuration or Setting)</param>
        /// <param name="nameSpace">(Optional) nameSpace identifier</param>
        Task<SettingsServiceResponse> GetSettingForContextiModel(string contextId, string iModelId, string name, SettingType type, string nameSpace = null);

        /// <summary>
        /// Gets a specific setting for a specific application
        /// </summary>
        /// <param name="appId">The application ID</param>
        /// <param name="name">Name of the setting.</param>
        /// <param name="type">Setting Type (Configuration or Setting)</param>
        /// <param name="nameSpace">(Optional) nameSpace identifier</param>
        /// <returns>Setting Service response</returns>
        Task<SettingsServiceResponse> GetSettingForApplication(string appId, string name, SettingType type, string nameSpace = null);

        /// <summary>
        /// Gets a specific setting for a specific application and context
        /// </summary>
        /// <param name="appId">The application ID</param>
        /// <param name="contextId">The context ID</param>
        /// <param name="name">Name of the setting.</param>
        /// <param name="type">Setting Type (Configuration or Setting)</param>
        /// <param name="nameSpace">(Optional) nameSpace identifier</param>
        /// <returns>Setting Service response</returns>
        Task<SettingsServiceResponse> GetSettingForApplicationContext(string appId, string contextId, string name, SettingType type, string nameSpace = null);

        /// <summary>
        /// Gets a specific setting for a specific application and context
        /// </summary>
        /// <param name="appId">The application ID</param>
        /// <param name="contextId">The context ID</param>
        /// <param name="iModelId">The iModel ID</param>
        /// <param name="name">Name of the setting.</param>
        /// <param name="type">Setting Type (Configuration or Setting)</param>
        /// <param name="nameSpace">(Optional) nameSpace identifier</param>
        /// <returns>Setting Service response</returns>
        Task<SettingsServiceResponse> GetSettingForApplicationContextiModel(string appId, string contextId, string iModelId, string name, SettingType type, string nameSpace = null);

        /// <summary>
        /// Gets a users specific setting for a specific context.
        /// </summary>
        /// <param name="contextId">The context ID</param>
        /// <param name="name">Name of the setting.</param>
        /// <param name="type">Setting Type (Configuration or Setting)</param>
        /// <param name="nameSpace">(Optional) nameSpace identifier</param>
        /// <returns>Setting Service response</returns>
        Task<SettingsServiceResponse> GetUserSettingForContext(string contextId, string name, SettingType type, string nameSpace = null);

        /// <summary>
        /// Gets a users specific setting for a specific context with the provided iModelId.
        /// </summary>
        /// <param name="contextId">The context ID</param>
        /// <param name="iModelId">The iModel ID to get the setting from</param>
        /// <param name="name">Name of the setting.</param>
        /// <param name="type">Setting Type (Configuration or Setting)</param>
        /// <param name="nameSpace">(Optional) nameSpace identifier</param>
        /// <returns>Setting Service response</returns>
        Task<SettingsServiceResponse> GetUserSettingForContextiModel(string contextId, string iModelId, string name, SettingType type, string nameSpace = null);

        /// <summary>
        /// Gets a users specific setting for a specific application.
        /// </summary>
        /// <param name="appId">The application ID</param>
        /// <param name="name">Name of the setting.</param>
        /// <param name="type">Setting Type (Configuration or Setting)</param>
        /// <param name="nameSpace">(Optional) nameSpace identifier</param>
        /// <returns>Setting Service response</returns>
        Task<SettingsServiceResponse> GetUserSettingForApplication(string appId, string name, SettingType type, string nameSpace = null);

        /// <summary>
        /// Gets a users specific setting for a specific application and context.
        /// </summary>
        /// <param name="appId">The application ID</param>
        /// <param name="contextId">The context ID</param>
        /// <param name="name">Name of the setting.</param>
        /// <param name="type">Setting Type (Configuration or Setting)</param>
        /// <param name="nameSpace">(Optional) nameSpace identifier</param>
        /// <returns>Setting Service response</returns>
        Task<SettingsServiceResponse> GetUserSettingForApplicationContext(string appId, string contextId, string name, SettingType type, string nameSpace = null);

        /// <summary>
        /// Gets a users specific setting for a specific application and context.
        /// </summary>
        /// <param name="appId">The application ID</param>
        /// <param name="contextId">The context ID</param>
        /// <param name="iModelId">The iModel ID</param>
        /// <param name="name">Name of the setting.</param>
        /// <param name="type">Setting Type (Configuration or Setting)</param>
        /// <param name="nameSpace">(Optional) nameSpace identifier</param>
        /// <returns>Setting Service response</returns>
        Task<SettingsServiceResponse> GetUserSettingForApplicationContextiModel(string appId, string contextId, string iModelId, string name, SettingType type, string nameSpace = null);

        #endregion

        #region Create Settings

        /// <summary>
        /// Creates a new setting for a specific context. Fails if setting already exists. Use CreateOrUpdateSetting instead to protect against missing scenarios.
        /// </summary>
        /// <param name="contextId">The context ID</param>
        /// <param name="setting">The settings object that contains the setting name, value, type of data, and optionally a nameSpace and customKey to be accompanied by the name to grab the setting.</param>
        /// <param name="type">The Setting type (Congiguration or Setting)</param>
        /// <returns>Response Object</returns>
        Task<SettingsServiceResponse> CreateSettingForContext(string contextId, SettingsServiceSetting setting, SettingType type);
        /// <summary>
        /// Creates a new setting for a specific context with the ability to specifiy the iModelId. Fails if setting already exists. Use CreateOrUpdateSetting instead to protect against missing scenarios.
        /// </summary>
        /// <param name="contextId">The context ID</param>
        /// <param name="iModelId">The iModel ID</param>
        /// <param name="setting">The settings object that contains the setting name, value, type of data, and optionally a nameSpace and customKey to be accompanied by the name to grab the setting.</param>
        /// <param name="type">The Setting type (Congiguration or Setting)</param>
        /// <returns>Response Object</returns>
        Task<SettingsServiceResponse> CreateSettingForContextiModel(string contextId, string iModelId, SettingsServiceSetting setting, SettingType type);

        /// <summary>
        /// Creates a new setting for a specific application. Fails if setting already exists. Use CreateOrUpdateSetting instead to protect against missing scenarios.
        /// </summary>
        /// <param name="appId">The app ID to associate the settings with</param>
        /// <param name="setting">The settings object that contains the setting name, value, type of data, and optionally a nameSpace and customKey to be accompanied by the name to grab the setting.</param>
        /// <param name="type">The Setting type (Congiguration or Setting)</param>
        /// <returns>Response Object</returns>
        Task<SettingsServiceResponse> CreateSettingForApplication(string appId, SettingsServiceSetting setting, SettingType type);

        /// <summary>
        /// Creates a new setting for a specific app and context combo. Fails if setting already exists. Use CreateOrUpdateSetting instead to protect against missing scenarios.
        /// </summary>
        /// <param name="appId">The app ID to associate the settings with</param>
        /// <param name="contextId">The context ID</param>
        /// <param name="setting">The settings object that contains the setting name, value, type of data, and optionally a nameSpace and customKey to be accompanied by the name to grab the setting.</param>
        /// <param name="type">The Setting type (Congiguration or Setting)</param>
        /// <returns>Response Object</returns>
        Task<SettingsServiceResponse> CreateSettingForApplicationContext(string appId, string contextId, SettingsServiceSetting setting, SettingType type);

        /// <summary>
        /// Creates a new setting for a specific app and context combo with the ability to specifiy the iModelId. Fails if setting already exists. Use CreateOrUpdateSetting instead to protect against missing scenarios.
        /// </summary>
        /// <param name="appId">The app ID to associate the settings with</param>
        /// <param name="contextId">The context ID</param>
        /// <param name="iModelId">The iModel ID.</param>
        /// <param name="setting">The settings object that contains the setting name, value, type of data, and optionally a nameSpace and customKey to be accompanied by the name to grab the setting.</param>
        /// <param name="type">The Setting type (Congiguration or Setting)</param>
        /// <returns>Response Object</returns>
        Task<SettingsServiceResponse> CreateSettingForApplicationContextiModel(string appId, string contextId, string iModelId, SettingsServiceSetting setting, SettingType type);

        /// <summary>
        /// Creates a new user setting for a specific context. Fails if setting already exists. Use CreateOrUpdateSetting instead to protect against missing scenarios.
        /// </summary>
        /// <param name="contextId">The context ID</param>
        /// <param name="setting">The settings object that contains the setting name, value, type of data, and optionally a nameSpace and customKey to be accompanied by the name to grab the setting.</param>
        /// <param name="type">The Setting type (Congiguration or Setting)</param>
        /// <returns>Response Object</returns>
        Task<SettingsServiceResponse> CreateUserSettingForContext(string contextId, SettingsServiceSetting setting, SettingType type);

        /// <summary>
        /// Creates a new user setting for a specific context. Fails if setting already exists. Use CreateOrUpdateSetting instead to protect against missing scenarios.
        /// </summary>
        /// <param name="contextId">The context ID</param>
        /// <param name="iModelId">The iModel ID</param>
        /// <param name="setting">The settings object that contains the setting name, value, type of data, and optionally a nameSpace and customKey to be accompanied by the name to grab the setting.</param>
        /// <param name="type">The Setting type (Congiguration or Setting)</param>
        /// <returns>Response Object</returns>
        Task<SettingsServiceResponse> CreateUserSettingForContextiModel(string contextId, string iModelId, SettingsServiceSetting setting, SettingType type);

        /// <summary>
        /// Creates a new user setting for a specific app. Fails if setting already exists. Use CreateOrUpdateSetting instead to protect against missing scenarios.
        /// </summary>
        /// <param name="appId">The app ID to associate the settings with</param>
        /// <param name="setting">The settings object that contains the setting name, value, type of data, and optionally a nameSpace and customKey to be accompanied by the name to grab the setting.</param>
        /// <param name="type">The Setting type (Congiguration or Setting)</param>
        /// <returns>Response Object</returns>
        Task<SettingsServiceResponse> CreateUserSettingForApplication(string appId, SettingsServiceSetting setting, SettingType type);

        /// <summary>
        /// Creates a new setting for a specific user, app, and context combo. Fails if setting already exists. Use CreateOrUpdateSetting instead to protect against missing scenarios.
        /// </summary>
        /// <param name="appId">The app ID to associate the settings with</param>
        /// <param name="contextId">The context ID</param>
        /// <param name="setting">The settings object that contains the setting name, value, type of data, and optionally a nameSpace and customKey to be accompanied by the name to grab the setting.</param>
        /// <param name="type">The Setting type (Congiguration or Setting)</param>
        /// <returns>Response Object</returns>
        Task<SettingsServiceResponse> CreateUserSettingForApplicationContext(string appId, string contextId, SettingsServiceSetting setting, SettingType type);

        /// <summary>
        /// Creates a new user setting for a specific app and context combo with the ability to specifiy the iModelId. Fails if setting already exists. Use CreateOrUpdateSetting instead to protect against missing scenarios.
        /// </summary>
        /// <param name="appId">The app ID to associate the settings with</param>
        /// <param name="contextId">The context ID</param>
        /// <param name="iModelId">The iModel ID.</param>
        /// <param name="setting">The settings object that contains the setting name, value, type of data, and optionally a nameSpace and customKey to be accompanied by the name to grab the setting.</param>
        /// <param name="type">The Setting type (Congiguration or Setting)</param>
        /// <returns>Response Object</returns>
        Task<SettingsServiceResponse> CreateUserSettingForApplicationContextiModel(string appId, string contextId, string iModelId, SettingsServiceSetting setting, SettingType type);

        #endregion

        #region CreateOrUpdateSettings
        Task<SettingsServiceResponse> CreateOrUpdateSettingForContext(string contextId, string name, SettingsServiceSetting setting, SettingType type, string nameSpace = null);

        Task<SettingsServiceResponse> CreateOrUpdateSettingForContextiModel(string contextId, string iModelId, string name, SettingsServiceSetting setting, SettingType type, string nameSpace = null);

        Task<SettingsServiceResponse> CreateOrUpdateSettingForApplication(string appId, string name, SettingsServiceSetting setting, SettingType type, string nameSpace = null);

        Task<SettingsServiceResponse> CreateOrUpdateSettingForApplicationContext(string appId, string contextId, string name, SettingsServiceSetting setting, SettingType type, string nameSpace = null);

        Task<SettingsServiceResponse> CreateOrUpdateSettingForApplicationContextiModel(string appId, string contextId, string iModelId, string name, SettingsServiceSetting setting, SettingType type, string nameSpace = null);


        Task<SettingsServiceResponse> CreateOrUpdateUserSettingForContext(string contextId, string name, SettingsServiceSetting setting, SettingType type, string nameSpace = null);

        Task<SettingsServiceResponse> CreateOrUpdateUserSettingForContextiModel(string contextId, string iModelId, string name, SettingsServiceSetting setting, SettingType type, string nameSpace = null);

        Task<SettingsServiceResponse> CreateOrUpdateUserSettingForApplication(string appId, string name, SettingsServiceSetting setting, SettingType type, string nameSpace = null);

        Task<SettingsServiceResponse> CreateOrUpdateUserSettingForApplicationContext(string appId, string contextId, string name, SettingsServiceSetting setting, SettingType type, string nameSpace = null);

        Task<SettingsServiceResponse> CreateOrUpdateUserSettingForApplicationContextiModel(string appId, string contextId, string iModelId, string name, SettingsServiceSetting setting, SettingType type, string nameSpace = null);

        #endregion

        #region Delete Settings
        /// <summary>
        /// Deletes settings at the context level.
        /// </summary>
        /// <param name="contextId">The contextID of the context.</param>
        /// <param name="name">Setting name to delete</param>
        Task<string> DeleteSettingForContext(string contextId, string name, SettingType type, string nameSpace = null);

        /// <summary>
        /// Deletes settings at the context level with the provided iModelId.
        /// </summary>
        /// <param name="contextId">The contextID of the context.</param>
        /// <param name="iModelId">The iModel ID.</param>
        /// <param name="name">Setting name to delete</param>
        Task<string> DeleteSettingForContextiModel(string contextId, string iModelId, string name, SettingType type, string nameSpace = null);

        /// <summary>
        /// Deletes settings at the application level.
        /// </summary>
        /// <param name="appId">The appId of the application.</param>
        /// <param name="name">Setting name to delete</param>
        Task<string> DeleteSettingForApplication(string appId, string name, SettingType type, string nameSpace = null);

        /// <summary>
        /// Deletes settings at the application and context level.
        /// </summary>
        /// <param name="appId">The appID of the context.</param>
        /// <param name="contextId">The contextId the setting is connected to.</param>
        /// <param name="name">Setting name to delete</param>
        Task<string> DeleteSettingForApplicationContext(string appId, string contextId, string name, SettingType type, string nameSpace = null);

        /// <summary>
        /// Deletes settings at the application and context level with the provided iModelId
        /// </summary>
        /// <param name="appId">The appID of the context.</param>
        /// <param name="contextId">The contextId the setting is connected to.</param>
        /// <param name="iModelId">The iModel ID.</param>
        /// <param name="name">Setting name to delete</param>
        Task<string> DeleteSettingForApplicationContextiModel(string appId, string contextId, string iModelId, string name, SettingType type, string nameSpace = null);

        /// <summary>
        /// Deletes user settings at the context level.
        /// </summary>
        /// <param name="contextId">The contextID of the context.</param>
        /// <param name="name">Setting name to delete</param>
        Task<string> DeleteUserSettingForContext(string contextId, string name, SettingType type, string nameSpace = null);

        /// <summary>
        /// Deletes user settings at the context level with the provided iModelId.
        /// </summary>
        /// <param name="contextId">The contextID of the context.</param>
        /// <param name="iModelId">The iModelId.</param>
        /// <param name="name">Setting name to delete</param>
        Task<string> DeleteUserSettingForContextiModel(string contextId, string iModelId, string name, SettingType type, string nameSpace = null);

        /// <summary>
        /// Deletes user settings at the application level.
        /// </summary>
        /// <param name="appId">The appId of the application.</param>
        /// <param name="name">Setting name to delete</param>
        Task<string> DeleteUserSettingForApplication(string appId, string name, SettingType type, string nameSpace = null);

        /// <summary>
        /// Deletes user settings at the application and context level.
        /// </summary>
        /// <param name="appId">The appID of the context.</param>
        /// <param name="contextId">The contextId the setting is connected to.</param>
        /// <param name="name">Setting name to delete</param>
        /// <param name="type">Setting type</param>
        /// <param name="nameSpace">Namespace value.</param>
        /// <returns>Innovation API response</returns>
        Task<string> DeleteUserSettingForApplicationContext(string appId, string contextId, string name, SettingType type, string nameSpace = null);

        /// <summary>
        /// Deletes user settings at the application and context level.
        /// </summary>
        /// <param name="appId">The appID of the context.</param>
        /// <param name="contextId">The contextId the setting is connected to.</param>
        /// <param name="iModelId">The iModelId.</param>
        /// <param name="name">Setting name to delete</param>
        /// <param name="type">Setting type</param>
        /// <param name="nameSpace">Namespace value.</param>
        /// <returns>Innovation API response</returns>
        Task<string> DeleteUserSettingForApplicationContextiModel(string appId, string contextId, string iModelId, string name, SettingType type, string nameSpace = null);
        #endregion
    }
}
