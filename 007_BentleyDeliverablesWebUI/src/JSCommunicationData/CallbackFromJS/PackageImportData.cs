/*
 * Holds the attachments, package code, version postfix, confidentiality flag and root path of an
 * import, as public fields.
 */
using System;
using System.Collections.Generic;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS
{
	internal class PackageImportData
	{
		public IEnumerable<PackageAttachment> Attachments;
		public String PackageCode;
		public String VersionPostfix;
		public bool IsConfidential;
		public String RootPath;
	}
}
