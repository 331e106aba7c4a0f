/*
 * Identifies the user behind an audit record by type, URI, email, name, organization and project,
 * with null fields left out of the JSON.
 */
using BRIRIBEX.Model.Enum;
using Newtonsoft.Json;

namespace BRIRIBEX.Audit.Info
{
    public class User
    {
        public User()
        {
            // Both nested objects start non-null, so they appear in the JSON unless a caller
            // clears them.
            this.Organization = new Organization();
            this.Project = new Project();
        }
        /// <summary>
        /// Value-type enum, so it is always written even when other fields are omitted.
        /// </summary>
        public UserType UserType { get; set; }
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public string UserUri { get; set; }
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public string Email { get; set; }
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public string FirstName { get; set; }
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public string LastName { get; set; }
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public Organization Organization { get; set; }
        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public Project Project { get; set; }
    }
}
