using Bentley.Deliverables.WebUI.Handlers;

namespace Bentley.Deliverables.WebUI.Dialogs
{
    /// <summary>
    /// State of JS dialogs - can't close while dialogs are open.
    /// </summary>
    public class BrowserDialogState
    {
        public CanBrowserClose canBrowserClose;

        public BrowserDialogState()
        {
            canBrowserClose = CanBrowserClose.Unset;
        }
    }
}
