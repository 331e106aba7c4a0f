/*
 * Describes reviewers being added to a package. AddPackageReviewers carries the target ids,
 * message, due date and reviewer array, and AdditionalReviewer holds one reviewer.
 * AddAdditionalReviewers also lists the package items involved.
 */
namespace BRIRIBEX.Audit
{
    public class AddPackageReviewers :  IBtsAuditEntity
    {
        public System.Guid Id { get; set; }
        public System.Guid ProjectId { get; set; }
        public string Message { get; set; }
        public System.DateTime DueDate { get; set; }
        public int ResponseDueReminderDaysCount { get; set; } 
        public AdditionalReviewer[] Reviewers { get; set; }
    }

    public class AdditionalReviewer :  IBtsAuditEntity
    {
        public Info.User User { get; set; }
        public bool IsConsolidator { get; set; }
        /// <summary>
        /// Marked obsolete, so code that uses it gets a compiler warning, and it is left out of the
        /// JSON when null.
        /// </summary>
        [System.Obsolete]
        [Newtonsoft.Json.JsonProperty(NullValueHandling = Newtonsoft.Json.NullValueHandling.Ignore)]
        public string Email { get; set; }
    }
    public class AddAdditionalReviewers : AddPackageReviewers, IBtsAuditEntity
    {
        public PackageItem[] PackageItems { get; set; }
    }
}
