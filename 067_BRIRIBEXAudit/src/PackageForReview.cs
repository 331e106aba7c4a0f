/*
 * Records a package sent for review: its status and review state, who sent it to whom and when,
 * and the comments on both sides.
 */
namespace BRIRIBEX.Audit
{
    public class PackageForReview :  IBtsAuditEntity
    {
        public System.Guid Id { get; set; }
        public System.Guid ProjectId { get; set; }
        public BRIRIBEX.Model.Enum.IssueStatus IssueStatus { get; set; }
        public BRIRIBEX.Model.Enum.ReviewState ReviewState { get; set; }
        public Info.User SentForReviewBy { get; set; }
        public Info.User SentForReviewTo { get; set; }
        public System.DateTime? SentForReviewDate { get; set; }
        public string SentForReviewComment { get; set; }
        public string ReviewComment { get; set; }
        /// <summary>
        /// Obsolete and omitted from the JSON when null; SentForReviewTo holds the user.
        /// </summary>
        [System.Obsolete]
        [Newtonsoft.Json.JsonProperty(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string SentForReviewToEmail { get; set; }
    }
}
