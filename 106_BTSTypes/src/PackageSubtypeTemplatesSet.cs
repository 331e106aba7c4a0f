/*
 * Template set belonging to a package subtype. It adds a ToClass link back to its PackageSubtype
 * and a FromClass link to its array of PackageSubtypeTemplate entries.
 */
using WSGSharp;

namespace BTSTypes
{
    public class PackageSubtypeTemplatesSet : PackageItemAttributeTemplatesSet
    {
        [RelatedClass("PckSbtp_PckgItemAttrTmplsSet", "PckgSubtype", WSGSharp.Direction.ToClass)]
        public PackageSubtype PackageSubtype { get; set; }

        [RelatedClass("PckgItemAttrTmplsSet_PckgItemAttrTmpl", "PckgItemAttrTmpl", WSGSharp.Direction.FromClass)]
        public PackageSubtypeTemplate[] Templates { get; set; }
    }
}
