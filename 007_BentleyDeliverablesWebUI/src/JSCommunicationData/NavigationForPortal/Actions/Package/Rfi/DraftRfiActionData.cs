using System;

using Newtonsoft.Json;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package.Rfi
{
	public class DraftRfiActionData : IDraftPackageActionData
	{
		public ActionType ActionType => ActionType.DraftRfi;
		public string RepositoryId { get; set; }
		public Guid PackageId { get; set; }
		public PackageDirection PackageDirection => PackageDirection.Draft;
		public PackageType PackageType => PackageType.Rfi;

		public TemplateTypeDraft TemplateType { get; set; }

		/// <summary>
		/// The tab activity to do after navigation has taken place, such as importing
		/// For Deliverables we don't support this
		/// </summary>
		[JsonProperty(PropertyName = "tabType")]
		public DraftRfiTabType TabType { get; set; }
	}
}
