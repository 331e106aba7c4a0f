/*
 * Defines the audit payload for adding an advisor to an answer, reusing every AddPackageReviewers
 * field plus the advised answer. It also declares the PackageItem and AdvisedAnswer shapes nested
 * inside such payloads.
 */
namespace BRIRIBEX.Audit
{
    public class AddAnswerAdvisor : AddPackageReviewers, IBtsAuditEntity
    {
        public AdvisedAnswer Answer { get; set; }
    }
    public class PackageItem
    {
        public System.Guid Id { get; set; }
        /// <summary>
        /// Nullable, so an item may carry no file.
        /// </summary>
        public System.Guid? FileId { get; set; }
        public string Name { get; set; }
        public System.Guid ResponseId { get; set; }
        public bool IsConsolidatorResponse { get; set; }
        public Info.User Recipient { get; set; }
    }
    public class AdvisedAnswer
    {
        public System.Guid Id { get; set; }
        public int Iteration { get; set; }
        public System.Guid QuestionId { get; set; }
        public Info.User Recipient { get; set; }
        public bool IsConsolidatorAnswer { get; set; }
        [System.Obsolete]
        [Newtonsoft.Json.JsonProperty(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string RecipientEmail { get; set; }
    }
}
