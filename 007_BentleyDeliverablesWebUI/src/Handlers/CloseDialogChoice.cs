namespace Bentley.Deliverables.WebUI.Handlers
{
    /// <summary>
    /// Marks the type of client-side dialog the user chose. Closes or leaves open a client-side
    /// dialog.
    /// </summary>
    public enum CloseDialogChoice
    {
        ShouldClose = 0,
        WasNotShown = 1
    }
}
