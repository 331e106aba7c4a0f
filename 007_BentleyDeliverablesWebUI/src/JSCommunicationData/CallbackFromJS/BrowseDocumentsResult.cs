using System.Collections.Generic;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS
{
	public class BrowseDocumentsResult
	{
		/// <summary>
		/// Contains the document ids that are either:
		/// - results from a strict document search (search all file types)
		/// - the documents related to the package's document set
		/// </summary>
		public IEnumerable<string> DocumentsIds { get; set; }
	}
}
