/*
 * Carries the document path ids, as strings, used to select documents by path.
 */
using System;
using System.Collections.Generic;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS
{
	public class SelectDocumentsByDocumentPathIdForInputParameters
	{
		public IEnumerable<String> DocumentPathIds { get; set; }
	}
}
