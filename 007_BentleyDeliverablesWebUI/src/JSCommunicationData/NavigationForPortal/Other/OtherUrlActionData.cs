/*
 * Navigation action carrying a URL serialized as "url"; its ActionType is always OtherUrl.
 */
using Newtonsoft.Json;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Other
{
	public class OtherUrlActionData : IActionData
	{
		[JsonProperty(PropertyName = "url")]
		public string Url { get; set; }

		public ActionType ActionType => ActionType.OtherUrl;
	}
}
