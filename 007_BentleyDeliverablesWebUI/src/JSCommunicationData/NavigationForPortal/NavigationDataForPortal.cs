using System.Diagnostics.Contracts;

using Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package.Correspondence;
using Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package.Rfi;
using Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package.Transmittal;
using Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.PackageList;
using Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Other;

using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal
{
	public class NavigationDataForPortal
	{
		/// <summary>
		/// JS has multiple clients that may be used from their point of view, in Findra
		/// these are the different tabs that all use the same WebUI. For deliverable we can
		/// safely ignore this.
		/// </summary>
		[JsonProperty(PropertyName = "clientId")]
		public string ClientId { get; set; }

		/// <summary>
		/// The action the WebUI should take. The actions must inherit IActionData. This is to be used
		/// with the JObject class to read incoming json. If this was serialized as per normal with
		/// Newtonsoft.Json then the ActionData would be converted into an IActionData interface which is impossible
		/// </summary>
		[JsonProperty(PropertyName = "actionData")]
		public IActionData ActionData { get; set; }
	}
}
