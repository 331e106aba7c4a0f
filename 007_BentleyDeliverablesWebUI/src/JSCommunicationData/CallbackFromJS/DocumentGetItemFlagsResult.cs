using System;
using System.Collections.Generic;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS
{
	public class DocumentGetItemFlagsResult
	{
		/// <summary>
		/// The ProjectWise document's ItemFlags
		/// </summary>
		public Dictionary<Guid, int> ItemFlags { get; set; }
	}
}
