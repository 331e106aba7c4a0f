using System;
using System.Collections.Generic;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS
{
	public class DocumentGetDocumentNameResult
	{
		/// <summary>
		/// The document property DocumentName of each document, returns an empty string if it could not be found
		/// Unfortunately it is called DocumentName and not DocumentTitle
		///
		/// Note: This is a service level DocumentName not a DB object.
		/// </summary>
		public Dictionary<Guid, string> DocumentNames { get; set; }
	}
}
