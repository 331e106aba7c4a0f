/*
 * Records a package recall: who recalled it, why and when.
 */
namespace BRIRIBEX.Audit
{
    public class RecallPackage :  IBtsAuditEntity
    {
        public System.Guid Id { get; set; }
        public System.Guid ProjectId { get; set; }
        public Info.User RecalledByUser { get; set; }
        public string RecallReason { get; set; }
        public System.DateTime? RecalledDate { get; set; }
        /// <summary>
        /// Obsolete text field, omitted from the JSON when null; RecalledByUser holds the user.
        /// </summary>
        [System.Obsolete]
        [Newtonsoft.Json.JsonProperty(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RecalledByInfo { get; set; }
    }
}
