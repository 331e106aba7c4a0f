/*
 * Navigation action with no payload; its ActionType is always PackageList.
 */
namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.PackageList
{
	public class PackageListActionData : IActionData
	{
		public ActionType ActionType => ActionType.PackageList;
	}
}
