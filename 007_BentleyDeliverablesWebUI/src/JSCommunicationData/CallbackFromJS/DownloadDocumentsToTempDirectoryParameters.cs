using System.Collections.Generic;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS
{
	public class DownloadDocumentsToTempDirectoryParameters
	{
		/// <summary>
		/// The ids of the documents to fetch the CDE paths for
		/// </summary>
		public IEnumerable<string> DocumentIds { get; set; }
	}
}
