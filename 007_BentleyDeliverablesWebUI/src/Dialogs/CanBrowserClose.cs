namespace Bentley.Deliverables.WebUI.Dialogs
{
    /// <summary>
    /// Marks the type of client-side dialog the user chose. Closes or leaves open a client-side
    /// dialog.
    /// </summary>
    public enum CanBrowserClose
    {
        Unset = 0,
        CanClose = 1,
        NoAnswer = 2
    }
}
