/*
 * Defines a set of item attribute templates owned by a project, reached from Project through
 * Proj_PckgItemAttrTmplsSet, with its ProjectSetItemAttributeTemplate entries linked through
 * PckgItemAttrTmplsSet_PckgItemAttrTmpl; both names appear with Direction.Backward on the other
 * ends.
 */
using WSGSharp;
using System.Linq.Expressions;

namespace BTSTypes
{
	public class ProjectPackageItemAttributeTemplatesSet : PackageItemAttributeTemplatesSet
    {

        #region Owner Project

        [RelatedClass("Proj_PckgItemAttrTmplsSet", "Proj", Direction.Backward)]
        public Project Project { get; set; }

        #endregion Owner Project

        #region Related ItemAttributeTemplates

        [RelatedClass("PckgItemAttrTmplsSet_PckgItemAttrTmpl", "PckgItemAttrTmpl")]
        public ProjectSetItemAttributeTemplate[] ItemAttributeTemplates { get; set; }

        #endregion Related ItemAttributeTemplates
    }
}
