using System;
using System.Collections.Generic;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS
{
	public class DocumentGetVersionNumResult
	{
		/// <summary>
		/// Special property that is only really available for ProjectWise integration. Each time you modify
		/// a document, then check it in and see the "revision" of the document changes, this is the revision,
		/// or VersionNum as it is called numerically in Bentley.Deliverables.Storage. This can only be used when working
		/// with a ProjectWise integration, on the JS side they require a documentId to associate with the revision, in Deliverables
		/// we just do a sequential order 0, 1, 2 etc. If running in the Offline MODE all will be 0 until they are checked in
		/// in the show source function.
		///
		/// Note: This is a service level Revision not a DB object.
		/// </summary>
		public Dictionary<Guid, long> VersionNumbers { get; set; }
	}
}
