/*
 * Pairs a repository GUID with a string object id, serialized by Json.NET under camel-case keys.
 */
using Newtonsoft.Json;
using System;

namespace BRIRIBEX.Model
{
    public class EbObjectPropertyValue
    {
        [JsonProperty("repositoryId")]
        public Guid RepositoryId { get; set; }

        [JsonProperty("objectId")]
        public string ObjectId { get; set; }
    }
}
