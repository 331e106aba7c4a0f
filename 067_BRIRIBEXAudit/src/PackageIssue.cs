/*
 * Records a package's issue status change and, when known, the id of whoever issued it.
 */
namespace BRIRIBEX.Audit
{
    public class PackageIssue :  IBtsAuditEntity
    {
        public System.Guid Id { get; set; }

        public BRIRIBEX.Model.Enum.IssueStatus IssueStatus { get; set; }

        [Newtonsoft.Json.JsonProperty(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public System.Guid? IssuedBy { get; set; }

    }
}
