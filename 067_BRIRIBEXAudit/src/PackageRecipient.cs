/*
 * Records a package recipient by id, with name, surname and email each left out of the JSON when
 * null, so a record can carry just the id.
 */
namespace BRIRIBEX.Audit
{
    public class PackageRecipient : IBtsAuditEntity
    {
        public System.Guid Id { get; set; }

        [Newtonsoft.Json.JsonProperty(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Name { get; set; }

        [Newtonsoft.Json.JsonProperty(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Surname { get; set; }

        [Newtonsoft.Json.JsonProperty(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Email { get; set; }
    }
}
