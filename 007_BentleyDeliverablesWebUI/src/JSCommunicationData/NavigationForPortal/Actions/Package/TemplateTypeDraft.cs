namespace Bentley.Deliverables.WebUI.JSCommunicationData.NavigationForPortal.Actions.Package
{
    /// <summary>
    /// Marks the type of client-side dialog the user chose. Define a <see cref="Package"/>'s
    /// Draft status.
    /// </summary>
    public enum TemplateTypeDraft
    {
        None = 0,
        Subtype = 1,
        CopyOutgoing = 2,
        NewVersion = 3,
        CopyIncoming = 4,
        ForwardIncoming = 5
    }
}
