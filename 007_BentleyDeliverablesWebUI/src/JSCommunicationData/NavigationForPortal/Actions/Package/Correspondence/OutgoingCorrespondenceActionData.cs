using System;

using Newtonsoft.Json;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package.Correspondence
{
	public class OutgoingCorrespondenceActionData : IPackageActionData
	{
		public ActionType ActionType => ActionType.OutgoingCorrespondence;
		public string RepositoryId { get; set; }
		public Guid PackageId { get; set; }
		public PackageDirection PackageDirection => PackageDirection.Outgoing;
		public PackageType PackageType => PackageType.GeneralCorrespondence;

		/// <summary>
		/// The tab activity to do after navigation has taken place, such as importing
		/// For Deliverables we don't support this
		/// </summary>
		[JsonProperty(PropertyName = "tabType")]
		public OutgoingCorrespondenceTabType TabType { get; set; }
	}
}
