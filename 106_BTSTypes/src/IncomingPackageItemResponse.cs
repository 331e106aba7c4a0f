/*
 * One recipient's response to a package item. It ties together the item, the chosen possible
 * response, the responding recipient and the committing recipient, along with attached files,
 * additional reviews and a nullable due date.
 */
using System;
using WSGSharp;

namespace BTSTypes
{
    public class IncomingPackageItemResponse : PackageItemResponse
    {
        [RelatedClass("IPItem_IPItemResps", "IPItem", Direction.One)]
        public IncomingPackageItem PackageItem { get; set; }

        [RelatedClass("IPResp_IPItemResps", "IPResp", Direction.One)]
        public IncomingPackagePossibleItemResponse ResponseType { get; set; }

        [RelatedClass("IPRecip_IPItemResps", "IPRecip", Direction.One)]
        public IncomingPackageRecipient Recipient { get; set; }

        [RelatedClass("IPItemResp_IPItemRespFiles", "IPItemRespFile", Direction.Many)]
        public IncomingPackageItemResponseFile[] Files { get; set; }

        [RelatedClass("IPItemResp_IPItemRespAdvsResps", "IPItemRespAdvsResp", Direction.Many)]
        public IncomingPackageItemResponseAdditionalReview[] AdditionalReviews { get; set; }
 
        public DateTime? DueDate { get; set; }
 
        /// <summary>
        /// Uses its own relationship, separate from Recipient.
        /// </summary>
        [RelatedClass("IPRecip_IPItemRespsComitedBy", "IPRecip", Direction.One)]
        public IncomingPackageRecipient CommitedBy { get; set; }
    }
}
