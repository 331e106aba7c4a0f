/*
 * An additional review attached to an item response: a reviewing recipient, the chosen response
 * type, files, a due date with reminder days, a comment, a nullable commit date, and flags for a
 * later change and for deletion.
 */
using System;
using WSGSharp;

namespace BTSTypes
{
    public class IncomingPackageItemResponseAdditionalReview : BtsEntity
    {
        [RelatedClass("IPItemResp_IPItemRespAdvsResps", "IPItemResp", Direction.One)]
        public IncomingPackageItemResponse IncomingPackageItemResponse { get; set; }

        [RelatedClass("IPRecip_IPItemRespAdvsResps", "IPRecip", Direction.One)]
        public IncomingPackageRecipient Recipient { get; set; }

        [RelatedClass("IPResp_IPItemRespAdvsResps", "IPResp", Direction.One)]
        public IncomingPackagePossibleItemResponse ResponseType { get; set; }

        [RelatedClass("IPItemRespAdvsResp_IPItemRespAdvsRespFiles", "IPItemRespAdvsRespFile", Direction.Many)]
        public IncomingPackageItemResponseAdditionalReviewFile[] Files { get; set; }

        public DateTime ResponseDueDate { get; set; }

        public int ResponseDueReminderDaysCount { get; set; }

        public string Comment { get; set; }

        public DateTime? CommitedDate { get; set; }

        /// <summary>
        /// Nullable, so it can be left unset as well as true or false.
        /// </summary>
        public bool? IsChangedAfterIncludeInResponse { get; set; }

        public bool IsDeleted { get; set; }
    }
}
