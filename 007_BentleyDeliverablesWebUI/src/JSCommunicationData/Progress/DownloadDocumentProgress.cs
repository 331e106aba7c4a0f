using System;
using Bentley.Deliverables.WebUI.ErrorHandling;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.Progress
{
	public class DownloadDocumentProgress
	{
		/// <summary>
		/// Document GUID
		/// </summary>
		public Guid DocumentId { get; set; }

		/// <summary>
		/// Guid of the document path, used to distinguish between other documents in the package pipeline
		/// </summary>
		public Guid DocumentPathId { get; set; }

		/// <summary>
		/// Documentation download progress in percentage
		/// </summary>
		public int Percentage { get; set; }

		/// <summary>
		/// Error carried from DeliverableGateway to display on UI Error window
		/// </summary>
		public ErrorForJs Error { get; set; }
	}
}
