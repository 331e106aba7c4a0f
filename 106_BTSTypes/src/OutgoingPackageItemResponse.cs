/*
 * Response to an outgoing package item, related to the item, a recipient, a chosen possible
 * response and its response files.
 */
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingPackageItemResponse : PackageItemResponse
    {
        #region Relations

        [RelatedClass("OPItem_OPItemResp", "OPItem", Direction.Forward, false)]
        public OutgoingPackageItem PackageItem { get; set; }
        /// <summary>
        /// Files is the Backward end of OPItemResp_OPItemRespFile; its Forward end is
        /// OutgoingPackageItemResponseFile.Response.
        /// </summary>
        [RelatedClass("OPItemResp_OPItemRespFile", "OPItemRespFl", Direction.Backward, false)]
        public OutgoingPackageItemResponseFile[] Files { get; set; }
        [RelatedClass("OPRecp_OPItemResps", "OPRecip", Direction.Forward, false)]
        public OutgoingPackageRecipient Recipient { get; set; }
        [RelatedClass("OPResp_OPItemResps", "OPResp", Direction.Forward, false)]
        public OutgoingPackagePossibleItemResponse ResponseType { get; set; }

        #endregion

        public OutgoingPackageItemResponse() : base()
        {
        }
    }
}
