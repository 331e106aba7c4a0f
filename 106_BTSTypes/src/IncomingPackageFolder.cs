/*
 * Models a folder tree inside an incoming package: each folder links to its package, a parent
 * folder, child folders, items and attributes. Parent and children share the relationship
 * IPFld_IPFlds, read in the One direction for the parent and the Many direction for the children.
 */
using System;
using WSGSharp;

namespace BTSTypes
{
    public class IncomingPackageFolder : Folder
    {
        [RelatedClass("IP_IPFlds", "IP", Direction.One)]
        public IncomingPackage Package { get; set; }

        [RelatedClass("IPFld_IPFlds", "IPFld", Direction.One)]
        public IncomingPackageFolder ParentFolder { get; set; }

        [RelatedClass("IPFld_IPFlds", "IPFld", Direction.Many)]
        public IncomingPackageFolder[] Folders { get; set; }

        [RelatedClass("IPFld_IPItems", "IPItem", Direction.Many)]
        public IncomingPackageItem[] Items { get; set; }

        [RelatedClass("IPFld_Attrs", "Attr", Direction.Many)]
        public IncomingPackageFolderAttribute[] Attributes { get; set; }
    }

    public class IncomingPackageFolderAttribute : Attribute
    {
        [RelatedClass("IPFld_Attrs", "IPFld", Direction.One)]
        public IncomingPackageFolder Folder { get; set; }
    }
}
