using System;
using System.Collections.Generic;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS
{
	public class DocumentsGetLongPropertyResult
	{
		/// <summary>
		/// The document has a ProjectWise property named sDocVersion, this is the value, the key is the document id.
		/// </summary>
		public Dictionary<Guid, long> Property { get; set; }
	}
}
