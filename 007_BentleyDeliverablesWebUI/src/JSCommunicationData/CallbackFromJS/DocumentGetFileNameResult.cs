using System;
using System.Collections.Generic;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.CallbackFromJS
{
	public class DocumentGetFileNameResult
	{
		/// <summary>
		/// The file name of each document, returns an empty string if it could not be found
		/// </summary>
		public Dictionary<Guid, string> FileNames { get; set; }
	}
}
