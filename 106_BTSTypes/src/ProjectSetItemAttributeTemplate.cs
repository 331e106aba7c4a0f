/*
 * Defines an ItemTemplate that belongs to a ProjectPackageItemAttributeTemplatesSet, linked back
 * through PckgItemAttrTmplsSet_PckgItemAttrTmpl, and inherits the Attributes array from
 * ItemTemplate.
 */
using WSGSharp;

namespace BTSTypes
{
	public class ProjectSetItemAttributeTemplate : ItemTemplate
	{

		#region Owner ItemAttributeTemplatesSet

		[RelatedClass("PckgItemAttrTmplsSet_PckgItemAttrTmpl", "PckgItemAttrTmplsSet", Direction.Backward)]
		public ProjectPackageItemAttributeTemplatesSet PackageItemAttributeTemplatesSet { get; set; }

		#endregion Owner ItemAttributeTemplatesSet
	}
}
