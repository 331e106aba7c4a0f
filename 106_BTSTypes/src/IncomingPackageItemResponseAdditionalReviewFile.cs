/*
 * Links an additional review to one stored file through two relations, each pointing at a single
 * related object.
 */
using WSGSharp;

namespace BTSTypes
{
    public class IncomingPackageItemResponseAdditionalReviewFile : BtsEntity
    {
        [RelatedClass("IPItemRespAdvsResp_IPItemRespAdvsRespFiles", "IPItemRespAdvsResp", Direction.One)]
        public IncomingPackageItemResponseAdditionalReview AdditionalReview { get; set; }

        [RelatedClass("File_IPItemRespAdvsRespFiles", "File", Direction.One)]
        public File File { get; set; }
    }
}
