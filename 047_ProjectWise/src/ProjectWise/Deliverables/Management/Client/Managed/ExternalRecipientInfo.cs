using Newtonsoft.Json;

namespace ProjectWise.Deliverables.Management.Client.Managed
{
    /// <summary> External recipient info. </summary>
    public class ExternalRecipientInfo
    {
        public string Name;

        public string Surname;

        public string Email;

        public string Company;

        public string PackageId;

        /// <summary> Gets the full name. </summary>
        [JsonIgnore()]
        public string FullName { get { return string.Format("{0} {1}", Name, Surname); } }
    }
}
