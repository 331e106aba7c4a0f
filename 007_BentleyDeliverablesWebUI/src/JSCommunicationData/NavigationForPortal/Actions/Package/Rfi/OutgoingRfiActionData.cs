using System;

using Newtonsoft.Json;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package.Rfi
{
	public class OutgoingRfiActionData : IPackageActionData
	{
		public ActionType ActionType => ActionType.OutgoingRfi;
		public string RepositoryId { get; set; }
		public Guid PackageId { get; set; }
		public PackageDirection PackageDirection => PackageDirection.Outgoing;
		public PackageType PackageType => PackageType.Rfi;

		/// <summary>
		/// The tab activity to do after navigation has taken place, such as importing
		/// For Deliverables we don't support this
		/// </summary>
		[JsonProperty(PropertyName = "tabType")]
		public OutgoingRfiTabType TabType { get; set; }
	}
}
