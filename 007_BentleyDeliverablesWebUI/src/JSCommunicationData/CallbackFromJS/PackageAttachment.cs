/*
 * Describes one attachment to import: its URI, name, size, path, its bindings, and a file id that
 * stays Guid.Empty unless set.
 */
using System;
using System.Collections.Generic;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS
{
	internal class PackageAttachment
	{
		public String Uri { get; set; }
		public String FileName { get; set; }
		public long FileSize { get; set; }
		public Guid FileId { get; set; } = Guid.Empty;

		public IEnumerable<PackageAttachmentBinding> Bindings { get; set; }
		public String Path { get; set; }
	}
}
