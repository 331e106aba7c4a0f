/*
 * A file attached to an item response. It carries a name and an external id alongside its links to
 * the response and to the stored file.
 */
using System.Linq.Expressions;
using WSGSharp;

namespace BTSTypes
{
    public class IncomingPackageItemResponseFile : BtsEntity
    {
        public string Name { get; set; }

        public string ExternalId { get; set; }

        [RelatedClass("IPItemResp_IPItemRespFiles", "IPItemResp", Direction.One)]
        public IncomingPackageItemResponse Response { get; set; }

        [RelatedClass("File_IPItemRespFile", "File", Direction.One)]
        public File File { get; set; }
    }
}
