/*
 * Attachment change state; Existing is 0 and thus the default.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum PWAttachmentState
    {
        Existing = 0,
        Added = 1,
        Removed = 2
    }
}
