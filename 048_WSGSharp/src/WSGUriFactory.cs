using System;
using System.Collections.Generic;

namespace WSGSharp
{
    internal class WSGUriFactory
    {
        /// <summary>
        /// A packet of information necessary to construct a request to a basic wsg API endpoint.
        /// </summary>
        public struct ProduceIn : IWSGUriAccessParts
        {
            public Uri ServiceUri { get; set; }
            public string WSGVersion { get; set; }
            public string AreaName { get; set; }
            public string AreaId { get; set; }
            public string SchemaName { get; set; }
            public string ApiObjectClassName { get; set; }
            public string ApiObjectInstanceId { get; set; }

            // WSG batch instance queries are prefaced with the word "query" for non-batch queries, however batched instance
            // operations must be prefaced with the word "batch", and may only be for instances of the same type with the same
            // API Id and Schema Name.
            public string WsgBatchPrefix { get; set; }
        }

        private readonly IWSGUriAccessParts m_defaults;

        public WSGUriFactory(IWSGUriAccessParts defaults)
        {
            m_defaults = defaults;
        }

        public Uri Produce(ProduceIn input)
        {
            return Produce((IWSGUriAccessParts) input);
        }

        public Uri Produce(IWSGUriAccessParts wsgUriParts)
        {
            return ProduceCore(
                (wsgUriParts.ServiceUri == null) ? m_defaults.ServiceUri : wsgUriParts.ServiceUri,
                (wsgUriParts.WSGVersion == null) ? m_defaults.WSGVersion : wsgUriParts.WSGVersion,
                (wsgUriParts.AreaName == null) ? m_defaults.AreaName : wsgUriParts.AreaName,
                (wsgUriParts.AreaId == null) ? m_defaults.AreaId : wsgUriParts.AreaId,
                (wsgUriParts.SchemaName == null) ? m_defaults.SchemaName : wsgUriParts.SchemaName,
                (wsgUriParts.ApiObjectClassName == null) ? m_defaults.ApiObjectClassName : wsgUriParts.ApiObjectClassName,
                (wsgUriParts.ApiObjectInstanceId == null) ? m_defaults.ApiObjectInstanceId : wsgUriParts.ApiObjectInstanceId
                );
        }

        public Uri ProduceBatchUri(IWSGUriAccessParts wsgUriParts)
        {
            var baseUri = (wsgUriParts.ServiceUri == null) ? m_defaults.ServiceUri : wsgUriParts.ServiceUri;
            var wsgVersion = (wsgUriParts.WSGVersion == null) ? m_defaults.WSGVersion : wsgUriParts.WSGVersion;
            var prefix = (wsgUriParts.WsgBatchPrefix == null) ? m_defaults.WsgBatchPrefix : wsgUriParts.WsgBatchPrefix;
            var uriString = baseUri.AbsoluteUri + wsgVersion + "/$" + prefix;
            return new Uri(uriString);
        }

        private Uri ProduceCore(Uri serviceUri, string wsgVersion, string areaName, string areaId, string schemaName, string apiObjectClassName, string apiObjectInstanceId)
        {
            var uriComponentsList = new List<string> { wsgVersion, areaName, areaId, schemaName, apiObjectClassName, apiObjectInstanceId };
            for(var i = 0; i < uriComponentsList.Count; i++)
            {
                if(String.IsNullOrWhiteSpace(uriComponentsList[i]))
                {
                    uriComponentsList = uriComponentsList.GetRange(0, i);
                    break;
                }
            }

            return new Uri(serviceUri.AbsoluteUri + String.Join("/", uriComponentsList));
        }

        // Needed since structs cannot extend from structs or classes,
        // and ProduceIn needs to be a struct for concision at callsites
        internal interface IWSGUriAccessParts
        {
            Uri ServiceUri { get; }
            string WSGVersion { get; }
            string AreaName { get; }
            string AreaId { get; }
            string SchemaName { get; }
            string ApiObjectClassName { get; }
            string ApiObjectInstanceId { get; }
            string WsgBatchPrefix { get; }
        }
    }
}
