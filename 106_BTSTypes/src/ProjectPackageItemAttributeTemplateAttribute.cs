/*
 * Defines an Attribute attached to a project item template. Its PckgItemAttrTmpl_Attrs link,
 * declared Direction.Backward, reaches the owning ProjectSetItemAttributeTemplate, whose inherited
 * Attributes array is the forward side.
 */
using System;
using WSGSharp;

namespace BTSTypes
{
	/// <summary>
	/// Details of Attributes of BTS template Item
	/// </summary>
	public class ProjectPackageItemAttributeTemplateAttribute : Attribute
    {
        #region Owner ProjectSetItemAttributeTemplate

        [RelatedClass("PckgItemAttrTmpl_Attrs", "PckgItemAttrTmpl", Direction.Backward)]
        public ProjectSetItemAttributeTemplate ProjectSetItemAttributeTemplate { get; set; }

        #endregion Owner SetItemAttributeTemplate
    }
}
