using System;
using System.Collections.Generic;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS
{
	public class DocumentGetItemTypeResult
	{
		/// <summary>
		/// The ProjectWise ItemType, not to be confused with the package's IDocument.ItemTypeId
		/// </summary>
		public Dictionary<Guid, long> ItemTypes { get; set; }
	}
}
