/*
 * Holds JSON-serialized details of an external recipient. FullName is computed and skipped when
 * serializing.
 */
using Newtonsoft.Json;

namespace Bentley.Deliverables.Gateway.Model.Attachments
{
    public class ExternalRecipientInfo
    {
        public string Name;
        public string Surname;
        public string Email;
        public string Company;
        [JsonIgnore]
        public string FullName => $"{Name} {Surname}";
        public string PackageId;

    }
}
