using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IdentityModel.Tokens;
using System.Net.Http;
using Newtonsoft.Json;

namespace Bentley.Connect.Cloud.Interface
{
    public class Settingslist
    {
        public string name { get; set; }
        public string value { get; set; }
        public bool canoverride { get; set; }
    }

    public class SettingPropertiesBag
    {
        public List<Settingslist> settingslist { get; set; }
    }

    /// <summary>
    /// Represents the deserialized SettingsService REST API response
    /// </summary>
    /// <typeparam name="T">Type of the instance</typeparam>
    public class SettingsServiceResponse<T>
    {
        /// <summary>
        /// Gets or sets the ID of the instance
        /// </summary>
        [JsonProperty("id")]
        public string Id { get; set; }

        /// <summary>
        /// Gets or sets the name of the instance
        /// </summary>
        [JsonProperty("name")]
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the name of the instance namespace
        /// </summary>
        [JsonProperty("namespace")]
        public string Namespace { get; set; }

        /// <summary>
        /// Gets or sets the key->value collection of the instance's applied contexts
        /// </summary>
        [JsonProperty("contexts")]
        public Dictionary<string, string> Contexts { get; set; }

        /// <summary>
        /// Gets or sets the instance's properties
        /// </summary>
        [JsonProperty("properties")]
        public T Properties { get; set; }
    }
}
