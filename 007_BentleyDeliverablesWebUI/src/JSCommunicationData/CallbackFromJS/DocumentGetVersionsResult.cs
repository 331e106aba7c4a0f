using System;
using System.Collections.Generic;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS
{
	public class DocumentGetVersionsResult
	{
		/// <summary>
		/// This is used for matching documents
		///
		/// Key:
		/// Is the GUID of the document, this is actually an arbitrary ID for an individual file so a non-unique file
		/// to a file like a test folder, unlike the report id, also an arbitrary ID that is different for each report
		/// generated.
		///
		/// Value:
		/// Each version is a different version of that file/document, it needs the version number that is the
		/// actual revision from the ProWise API, so a Guid and a sequential number for the version in the database.
		///
		/// Note: This is a service level Revision not a DB object.
		/// </summary>
		public Dictionary<string, IEnumerable<DocumentVersionResult>> DocumentVersions { get; set; }
	}

	public class DocumentVersionResult
	{
		// DocumentID
		public String DocumentId { get; set; }

		// Revision (in Deliverable DB terms VersionNum)
		public int VersionNumber { get; set; }
	}
}
