/*
 * Describes one binding of an attachment: its source type, URL, revision, whether it is the
 * source, and an id defaulting to Guid.Empty.
 */
using BRIRIBEX.Model.Enum;

using System;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS
{
	internal class PackageAttachmentBinding
	{
		public Guid BindingId { get; set; } = Guid.Empty;
		public FileSourceType BindingType { get; set; }
		public String BindingUrl { get; set; }
		public bool IsSource { get; set; }
		public int Revision { get; set; }
	}
}
