/*
 * Mostly single bits, but NewVersion (0x12) and Modified (0x14) share bit 0x10, so masking with
 * 0x10 matches both.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum ChangedDocumentState
    {
        Unknown = 0x0,
        NoChanges = 0x1,
        NewVersion = 0x2 | 0x10,
        Modified = 0x4 | 0x10,
        DocumentMissing = 0x40,
        Suppressed = 0x80,
    }
}
