/*
 * Describes a project by URI, name and code, with its organization, for JSON audit records.
 */
using Newtonsoft.Json;

namespace BRIRIBEX.Audit.Info
{
    public class Project
    {
        public Project()
        {
            // Starts with an empty organization, so the JSON includes it unless a caller sets it
            // to null.
            this.Organization = new Organization() { };
        }
        public string ProjectUri { get; set; }
        public string Name { get; set; }
        public string Code { get; set; }

        [JsonProperty(NullValueHandling = NullValueHandling.Ignore)]
        public Organization Organization { get; set; }
    }
}
