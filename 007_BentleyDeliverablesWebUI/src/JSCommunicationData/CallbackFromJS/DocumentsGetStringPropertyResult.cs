using System;
using System.Collections.Generic;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS
{
	public class DocumentsGetStringPropertyResult
	{
		/// <summary>
		/// Key is the document id, property is a ProjectWise string property, not to be confused with the Bentley.Deliverables.Storage document properties
		/// </summary>
		public Dictionary<Guid, string> Property { get; set; }
	}
}
