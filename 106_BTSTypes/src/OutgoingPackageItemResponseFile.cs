/*
 * File attached to an item response, linking that response to a File and recording an optional
 * FirstDownloadDate.
 */
using System;
using WSGSharp;

namespace BTSTypes
{
    public class OutgoingPackageItemResponseFile : BtsEntity
    {
        #region Relations

        [RelatedClass("OPItemResp_OPItemRespFile", "OPItemResp", Direction.Forward, false)]
        public OutgoingPackageItemResponse Response { get; set; }
        [RelatedClass("File_OPItemRespFile", "File", Direction.Forward, false)]
        public File File { get; set; }
        public DateTime? FirstDownloadDate { get; set; }
        #endregion

        public OutgoingPackageItemResponseFile() : base()
        {
        }
    }
}
