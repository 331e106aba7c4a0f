namespace Bentley.Deliverables.WebUI
{
    /// <summary>
    /// Allow ManagedObjectTypeLearnController to have different logic for processing PDF attachments for documents in incoming and
    /// outgoing packages, based on the context of the request.
    /// </summary>
    public enum PdfLearnType
    {
        Incoming,
        Outgoing
    }
}
