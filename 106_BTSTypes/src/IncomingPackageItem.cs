/*
 * An item of an incoming package, linked to one folder, one file, one package and many item
 * responses. ItemAttributes has no RelatedClass tag; its typed values are read through
 * IncomingPackageItemAttribute.GetValue.
 */
using BRIRIBEX.Model.Enum;
using WSGSharp;

namespace BTSTypes
{
    public class IncomingPackageItem : PackageItem
    {
        [RelatedClass("IPFld_IPItems", "IPFld", Direction.One)]
        public IncomingPackageFolder Folder { get; set; }

        [RelatedClass("File_IPItem", "File", Direction.One)]
        public File File { get; set; }

        [RelatedClass("IPItem_IPItemResps", "IPItemResp", Direction.Many)]
        public IncomingPackageItemResponse[] Responses { get; set; }

        [RelatedClass("IP_IPItems", "IP", Direction.One)]
        public IncomingPackage Package { get; set; }

        public IncomingPackageItemAttribute[] ItemAttributes { get; set; }
    }
}
