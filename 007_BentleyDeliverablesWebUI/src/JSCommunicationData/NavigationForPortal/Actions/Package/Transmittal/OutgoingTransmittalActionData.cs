using System;

using Newtonsoft.Json;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package.Transmittal
{
	public class OutgoingTransmittalActionData : IPackageActionData
	{
		public ActionType ActionType => ActionType.OutgoingTransmittal;
		public string RepositoryId { get; set; }
		public Guid PackageId { get; set; }
		public PackageDirection PackageDirection => PackageDirection.Outgoing;
		public PackageType PackageType => PackageType.Transmittal;

		/// <summary>
		/// The tab activity to do after navigation has taken place, such as importing
		/// For Deliverables we don't support this
		/// </summary>
		[JsonProperty(PropertyName = "tabType")]
		public OutgoingTransmittalTabType TabType { get; set; }
	}
}
