namespace Bentley.CONNECT.Analytics.ServiceConfigLib
    {
    using System;
    using System.Collections.Generic;

    /// <summary>
    /// Represents a configured Cloud Service
    /// </summary>
    public class ConfiguredUploadService
        {
        /// <summary>
        /// New instance
        /// </summary>
        /// <param name="serviceId">Id of the Cloud Service</param>
        /// <param name="uri">Uri of the Cloud service</param>
        /// <param name="authentication">Authentication information for connecting to the Cloud Service</param>
        /// <param name="pluginSources">Sources are how data is pushed to the Cloud Service associated with this service</param>
        public ConfiguredUploadService(
            Guid serviceId, 
            Uri uri,
            ServiceAuthentication authentication,
            IList<ConfiguredUploadSource> pluginSources)
            {
            ServiceId = serviceId;
            PluginSources = pluginSources;
            Uri = uri;
            Authentication = authentication;
            }

        /// <summary>
        /// Id of the Cloud Service
        /// </summary>
        public Guid ServiceId { get; private set; }

        /// <summary>
        /// Uri of the Cloud service
        /// </summary>
        public Uri Uri { get; private set; }

        /// <summary>
        /// Sources are how data is pushed to the Cloud Service associated with this service
        /// </summary>
        public IList<ConfiguredUploadSource> PluginSources { get; private set; } 

        /// <summary>
        /// Authentication information for connecting to the Cloud Service
        /// </summary>
        public ServiceAuthentication Authentication { get; private set; }
        }
    }
