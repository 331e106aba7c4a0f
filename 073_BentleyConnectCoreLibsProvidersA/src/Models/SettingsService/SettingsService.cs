/*
 * Defines the request and response shapes for a settings service and maps setting kinds to their
 * names. The JsonProperty attributes bind lowercase JSON keys to these properties under
 * Newtonsoft.Json. GetSettingResponse wraps a page of SettingsServiceResponse items together with
 * a ContinuationToken for fetching the next page. SettingsServiceSetting carries only namespace,
 * name and properties, and leaves out the id and contexts of a response item. Properties is typed
 * as object, so its JSON content is kept in whatever form the deserializer produces.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace Bentley.ConnectCoreLibs.Providers.Abstractions.Models.SettingsService
{
    /// <summary>
    /// GetSettingResponse
    /// </summary>
    public class GetSettingResponse
    {
        /// <summary>
        /// Settings
        /// </summary>
        public List<SettingsServiceResponse>? Settings { get; set; }
        /// <summary>
        /// ContinuationToken
        /// </summary>
        public string? ContinuationToken { get; set; }
    }

    /// <summary>
    /// SettingsServiceResponse
    /// </summary>
    public class SettingsServiceResponse
    {
        /// <summary>
        /// Id
        /// </summary>
        [JsonProperty("id")]
        public string? Id { get; set; }

        /// <summary>
        /// Name
        /// </summary>
        [JsonProperty("name")]
        public string? Name { get; set; }

        /// <summary>
        /// Namespace
        /// </summary>
        [JsonProperty("namespace")]
        public string? Namespace { get; set; }

        /// <summary>
        /// Contexts
        /// </summary>
        [JsonProperty("contexts")]
        public Dictionary<string, string>? Contexts { get; set; }

        /// <summary>
        /// Properties
        /// </summary>
        [JsonProperty("properties")]
        public object? Properties { get; set; }
    }

    /// <summary>
    /// SettingsServiceSetting
    /// </summary>
    public class SettingsServiceSetting
    {
        /// <summary>
        /// Namespace
        /// </summary>
        [JsonProperty("namespace")]
        public string? Namespace {get; set;}

        /// <summary>
        /// Name
        /// </summary>
        [JsonProperty("name")]
        public string? Name {get; set;}

        /// <summary>
        /// Properties
        /// </summary>
        [JsonProperty("properties")]
        public object? Properties {get; set;}
    }

    /// <summary>
    /// SettingTypeExtensions
    /// </summary>
    public static class SettingTypeExtensions
    {
        /// <summary>
        /// SettingTypeToString
        /// </summary>
        public static string SettingTypeToString(SettingType type)
        {
            // Maps each SettingType value to the literal name of that value.
            switch(type)
            {
                case SettingType.Configuration:
                    return "Configuration";
                case SettingType.Setting:
                    return "Setting";
                // Any value outside the two named cases, such as an integer cast to SettingType,
                // falls back to "Setting", so this method never returns null or throws.
                default:
                    return "Setting";
            }
        }
    }
}
