/*
 * Template choices; no member has value 1, so only 0, 2 and 3 are named.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum DraftTemplateType
    {
        NoTemplate = 0,
        CopyIncoming = 2,
        CopyOutgoing = 3,
    }
}
