/*
 * Defines one attribute of an item template: its name, data type, sequence number, required and
 * multi-value flags, file-system attribute type and predefined values, plus the Attributes linked
 * through PckgItemAttrTmpl_Attrs.
 */
using System.Collections.Generic;
using WSGSharp;
using BRIRIBEX.Model.Enum;

namespace BTSTypes
{
	public class ItemTemplate : BtsEntity
	{
		public ItemTemplate()
		{
			// Starts as an empty list so callers can add predefined values without a null check,
			// though the public setter can still replace it.
			this.PredefinedValues = new List<PredefinedValue>();
		}


		#region Properties

		public string Name { get; set; }

		public AttributeDataType DataType { get; set; }

		public int SequenceNumber { get; set; }

		public bool IsValueRequired { get; set; }

		public bool IsMultiValue { get; set; }

		public FileSystemAttributeType FileSystemAttributeType { get; set; }

		public ICollection<PredefinedValue> PredefinedValues { get; set; }

		#endregion Properties


		#region Related ItemAttributeTemplate Attributes

		/// <summary>
		/// ProjectSetItemAttributeTemplate inherits this array, and
		/// ProjectPackageItemAttributeTemplateAttribute declares the same relationship name with
		/// Direction.Backward to point back to its template.
		/// </summary>
		[RelatedClass("PckgItemAttrTmpl_Attrs", "Attr")]
		public ProjectPackageItemAttributeTemplateAttribute[] Attributes { get; set; }

		#endregion Related ItemAttributeTemplate Attributes
	}
}
