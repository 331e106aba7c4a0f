/*
 * Bundles a progress control and an import callback handler into one object; both are set at
 * construction and remain settable.
 */
namespace Bentley.Deliverables.WebUI.Handlers
{
	internal class ImportContext
	{
		public ImportContext(PortalProgressControl progressControl, ImportCallbackHandler callbackHandler)
		{
			ProgressControl = progressControl;
			CallbackHandler = callbackHandler;
		}

		public PortalProgressControl ProgressControl { get; set; }

		public ImportCallbackHandler CallbackHandler { get; set; }
	}
}
