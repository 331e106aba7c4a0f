/*
 * Wraps draft (outgoing) and incoming attribute templates behind one shape used by the seeker.
 * Each kind answers only its own key. Outgoing templates give an id and throw
 * NotSupportedException for a sequence number, and incoming ones do the reverse, which matches how
 * the item wrappers call them. On both kinds, IsDateTime tells GetValue when to reformat a value.
 */
namespace Bentley.Deliverables.Gateway.TransmittalTypes
{
	using System;

	internal abstract class SeekerPackageItemAttributeTemplateInfo
	{
		public abstract bool IsDateTime { get; }

		internal abstract Guid GetId();

		internal abstract int GetSequenceNumber();

		internal static SeekerPackageItemAttributeTemplateInfo Convert(BTSTypes.Operation.GetDraft.PackageItemAttributeTemplateInfo info)
		{
			return new OutgoingItemAttributeTemplateInfo(info);
		}

		internal static SeekerPackageItemAttributeTemplateInfo Convert(BTSTypes.Operation.GetIncomingPackage.PackageItemAttributeTemplateInfo info)
		{
			return new IncomingItemAttributeTemplateInfo(info);
		}

		private class OutgoingItemAttributeTemplateInfo : SeekerPackageItemAttributeTemplateInfo
		{
			private readonly BTSTypes.Operation.GetDraft.PackageItemAttributeTemplateInfo m_info;

			public OutgoingItemAttributeTemplateInfo(BTSTypes.Operation.GetDraft.PackageItemAttributeTemplateInfo info)
			{
				m_info = info;
			}

			public override bool IsDateTime => m_info.DataType == BRIRIBEX.Model.Enum.AttributeDataType.DateTime;

			internal override Guid GetId()
			{
				return m_info.Id;
			}

			internal override int GetSequenceNumber()
			{
				// Outgoing item attributes match through GetId, so they do not call this.
				throw new NotSupportedException();
			}
		}

		private class IncomingItemAttributeTemplateInfo : SeekerPackageItemAttributeTemplateInfo
		{
			private readonly BTSTypes.Operation.GetIncomingPackage.PackageItemAttributeTemplateInfo m_info;

			public IncomingItemAttributeTemplateInfo(BTSTypes.Operation.GetIncomingPackage.PackageItemAttributeTemplateInfo info)
			{
				m_info = info;
			}

			public override bool IsDateTime => m_info.DataType == BRIRIBEX.Model.Enum.AttributeDataType.DateTime;

			internal override Guid GetId()
			{
				// Incoming item attributes match through GetSequenceNumber, so they do not call
				// this.
				throw new NotSupportedException();
			}

			internal override int GetSequenceNumber()
			{
				return m_info.SequenceNumber;
			}
		}
	}
}
