/*
 * Builds the attribute list of a package item: one PWTrDocumentAttribute per attribute template,
 * in the order the templates come, each filled from the first item attribute that the template
 * defines. Incoming packages match attributes to templates by sequence number. Outgoing packages
 * are first copied into the draft shapes, with each attribute's template id resolved, and then go
 * through the draft overload. AttributeValueSeeker holds one call's attributes and turns each
 * template into a result. A template with no matching attribute yields an entry with an empty
 * AttributeId and a null Value.
 */
#pragma warning disable CA1819
// Transmittal Files schema defines Arrays as Properties
namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
	using System;
	using System.Collections.Generic;
	using System.Linq;

	/// <summary>
	/// Transmital specific DocumentAttribute object simmilar to DocumentAttribute.
	/// </summary>
	public class PWTrDocumentAttribute
	{
		/// <summary>
		/// Gets or sets Attribute Id.
		/// </summary>
		public System.Guid AttributeId;

		/// <summary>
		/// Gets or sets Value of Attribute.
		/// </summary>
		public object Value;

		/// <summary>
		/// Incoming case, where matching is by sequence number; the result has exactly one entry
		/// per template.
		/// </summary>
		internal static PWTrDocumentAttribute[] CollectItemAttributes(
			IOrderedEnumerable<BTSTypes.Operation.GetIncomingPackage.PackageItemAttributeTemplateInfo> attributeTemplates,
			IEnumerable<BTSTypes.Operation.GetIncomingPackage.ItemAttributeInfo> itemAttributes)
		{
			var seeker = AttributeValueSeeker
				.Create(itemAttributes);

			return attributeTemplates
				.Select(seeker.CreateDocumentAttribute).ToArray();
		}

		/// <summary>
		/// Returns the template's own Id when it is set. Otherwise it returns the Id of the first
		/// ordered template with the same SequenceNumber, or Guid.Empty if there is none. For
		/// example, an empty Id with SequenceNumber 3 takes the Id of the first template numbered
		/// 3.
		/// </summary>
		internal static Guid GetTemplateIdBySequenceNumber(
			BTSTypes.OutgoingPackageItemAttributeTemplate template,
			IOrderedEnumerable<BTSTypes.OutgoingPackageItemAttributeTemplate> attributeTemplates)
		{
			if (Guid.Empty != template.Id)
			{
				return template.Id;
			}

			var attributeTemplate = attributeTemplates
				.FirstOrDefault(at => at.SequenceNumber == template.SequenceNumber);

			if (attributeTemplate == null)
			{
				return Guid.Empty;
			}

			return attributeTemplate.Id;
		}

		/// <summary>
		/// An attribute whose PackageItemAttributeTemplate is null gets Guid.Empty as its template
		/// id. Both Selects are lazy and only run when the draft overload enumerates them.
		/// </summary>
		internal static PWTrDocumentAttribute[] CollectItemAttributes(
			IOrderedEnumerable<BTSTypes.OutgoingPackageItemAttributeTemplate> attributeTemplates,
			BTSTypes.OutgoingPackageItemAttribute[] itemAttributes)
		{
			var attTemplates = attributeTemplates
				.Select(at => new BTSTypes.Operation.GetDraft.PackageItemAttributeTemplateInfo
				{
					SequenceNumber = at.SequenceNumber,
					Id = at.Id,
					DataType = at.DataType
				});

			var attributes = itemAttributes
				.Select(a => new BTSTypes.Operation.GetDraft.ItemAttributeInfo
				{
					PackageItemAttributeTemplateId = a.PackageItemAttributeTemplate == null
						? Guid.Empty
						: GetTemplateIdBySequenceNumber(a.PackageItemAttributeTemplate, attributeTemplates),
					Id = a.Id,
					Value = a.Value
				});

			return CollectItemAttributes(attTemplates, attributes);
		}

		internal static PWTrDocumentAttribute[] CollectItemAttributes(
			IEnumerable<BTSTypes.Operation.GetDraft.PackageItemAttributeTemplateInfo> attributeTemplates,
			IEnumerable<BTSTypes.Operation.GetDraft.ItemAttributeInfo> itemAttributes)
		{
			var seeker = AttributeValueSeeker
				.Create(itemAttributes);

			return attributeTemplates
				.Select(seeker.CreateDocumentAttribute).ToArray();
		}
	}

	/// <summary>
	/// Copies the attributes to an array once, so each template lookup scans that array instead of
	/// re-running the source query.
	/// </summary>
	internal class AttributeValueSeeker
	{
		private readonly ICollection<SeekerItemAttributeInfo> m_attributes;

		private AttributeValueSeeker(IEnumerable<SeekerItemAttributeInfo> attributes)
		{
			// Null input leaves the list null, which CreateDocumentAttribute treats as having no
			// attributes.
			m_attributes = attributes?.ToArray();
		}

		internal static AttributeValueSeeker Create(IEnumerable<BTSTypes.Operation.GetDraft.ItemAttributeInfo> itemAttributes)
		{
			return new AttributeValueSeeker(
				itemAttributes == null
					? null
					: itemAttributes.Select(SeekerItemAttributeInfo.Convert));
		}

		internal static AttributeValueSeeker Create(IEnumerable<BTSTypes.Operation.GetIncomingPackage.ItemAttributeInfo> itemAttributes)
		{
			return new AttributeValueSeeker(
				itemAttributes == null
					? null
					: itemAttributes.Select(SeekerItemAttributeInfo.Convert));
		}

		internal PWTrDocumentAttribute CreateDocumentAttribute(BTSTypes.Operation.GetDraft.PackageItemAttributeTemplateInfo info)
		{
			return this.CreateDocumentAttribute(SeekerPackageItemAttributeTemplateInfo.Convert(info));
		}

		internal PWTrDocumentAttribute CreateDocumentAttribute(BTSTypes.Operation.GetIncomingPackage.PackageItemAttributeTemplateInfo info)
		{
			return this.CreateDocumentAttribute(SeekerPackageItemAttributeTemplateInfo.Convert(info));
		}

		internal PWTrDocumentAttribute CreateDocumentAttribute(SeekerPackageItemAttributeTemplateInfo info)
		{
			var res = new PWTrDocumentAttribute();
			// With duplicate matches, the first attribute wins.
			if (m_attributes == null)
			{
				return res;
			}

			var seekerItemAttributeInfo = m_attributes.FirstOrDefault(a => a.IsDefinedBy(info));
			if (seekerItemAttributeInfo == null)
			{
				return res;
			}

			res.AttributeId = seekerItemAttributeInfo.GetAttributeId();
			// The template is passed so that date-time values can be reformatted.
			res.Value = seekerItemAttributeInfo.GetValue(info);

			return res;
		}
	}
}
