/*
 * Wraps draft (outgoing) and incoming item attributes behind one shape, so AttributeValueSeeker
 * can match them to templates and read their values. Outgoing attributes match by template id and
 * incoming ones by sequence number. Each must therefore meet a template wrapper of the same kind,
 * since the other key throws NotSupportedException.
 */
namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
	using System;
	using System.Collections.Generic;
	using System.Text;

	internal abstract class SeekerItemAttributeInfo
	{
		internal abstract Guid GetAttributeId();

		internal abstract bool IsDefinedBy(SeekerPackageItemAttributeTemplateInfo info);

		internal static SeekerItemAttributeInfo Convert(BTSTypes.Operation.GetDraft.ItemAttributeInfo info)
		{
			return new OutgoingItemAttributeInfo(info);
		}

		internal static SeekerItemAttributeInfo Convert(BTSTypes.Operation.GetIncomingPackage.ItemAttributeInfo info)
		{
			return new IncomingItemAttributeInfo(info);
		}

		internal object GetValue(SeekerPackageItemAttributeTemplateInfo info)
		{
			if (!info.IsDateTime || this.Value == null)
			{
				return this.Value;
			}

			// Parses with the invariant culture, treating text that has no zone as UTC. Because
			// AdjustToUniversal is not set, the time is converted to local time before it is
			// written as year-month-day and 24-hour time. Text that does not parse is returned
			// unchanged.
			if (DateTime.TryParse(
				this.Value,
				System.Globalization.CultureInfo.InvariantCulture,
				System.Globalization.DateTimeStyles.AssumeUniversal,
				out var d))
			{
				return d.ToString("yyyy-MM-dd HH:mm:ss");
			}

			return this.Value;
		}

		protected abstract string Value { get; }

		private class OutgoingItemAttributeInfo : SeekerItemAttributeInfo
		{
			private readonly BTSTypes.Operation.GetDraft.ItemAttributeInfo m_info;

			public OutgoingItemAttributeInfo(BTSTypes.Operation.GetDraft.ItemAttributeInfo info)
			{
				m_info = info;
			}

			internal override Guid GetAttributeId()
			{
				return m_info.Id;
			}

			internal override bool IsDefinedBy(SeekerPackageItemAttributeTemplateInfo template)
			{
				return m_info.PackageItemAttributeTemplateId == template.GetId();
			}

			protected override string Value => m_info.Value;
		}

		private class IncomingItemAttributeInfo : SeekerItemAttributeInfo
		{
			private readonly BTSTypes.Operation.GetIncomingPackage.ItemAttributeInfo m_info;

			public IncomingItemAttributeInfo(BTSTypes.Operation.GetIncomingPackage.ItemAttributeInfo info)
			{
				m_info = info;
			}

			internal override Guid GetAttributeId()
			{
				// Incoming attributes carry no id, so one is built with the sequence number's
				// bytes at the front and the rest zero; equal sequence numbers give equal ids.
				byte[] b = new byte[16];
				System.BitConverter.GetBytes(m_info.SequenceNumber).CopyTo(b, 0);
				return new System.Guid(b);
			}

			internal override bool IsDefinedBy(SeekerPackageItemAttributeTemplateInfo template)
			{
				return m_info.SequenceNumber == template.GetSequenceNumber();
			}

			protected override string Value => m_info.Value;
		}
	}
}
