/*
 * Carries a repository GUID and object id, mapped to the JSON keys repositoryId and objectId.
 */
using System;

namespace BRIRIBEX.Model
{
    public class EbObjectPropertyValue
    {
        [Newtonsoft.Json.JsonProperty("repositoryId")]
        public Guid RepositoryId { get; set; }
        [Newtonsoft.Json.JsonProperty("objectId")]
        public String ObjectId { get; set; }
    }
}
