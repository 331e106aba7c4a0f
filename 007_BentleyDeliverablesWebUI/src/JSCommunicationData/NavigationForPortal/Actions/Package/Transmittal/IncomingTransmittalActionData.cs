using System;

using Newtonsoft.Json;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package.Transmittal
{
	public class IncomingTransmittalActionData : IPackageActionData
	{
		public ActionType ActionType => ActionType.IncomingTransmittal;
		public string RepositoryId { get; set; }
		public Guid PackageId { get; set; }
		public PackageDirection PackageDirection => PackageDirection.Incoming;
		public PackageType PackageType => PackageType.Transmittal;

		/// <summary>
		/// The tab activity to do after navigation has taken place, such as importing
		/// For Deliverables we don't support this
		/// </summary>
		[JsonProperty(PropertyName = "tabType")]
		public IncomingTransmittalTabType TabType { get; set; }
	}
}
