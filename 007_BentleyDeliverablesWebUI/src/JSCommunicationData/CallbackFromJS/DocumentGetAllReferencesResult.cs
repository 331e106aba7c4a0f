using System.Collections.Generic;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS
{
	/// <summary>
	/// The input list of documents to send to the JS, so it knows what documents to update
	/// </summary>
	public class DocumentGetAllReferencesResult
	{
		/// <summary>
		/// Lists each reference (inwards and outwards) to a document, the referenced document is not listed
		/// </summary>
		public IEnumerable<string> AllReferences { get; set; }
	}
}
