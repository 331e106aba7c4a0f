/*
 * Recipient kinds 1 and 2; a zero default matches neither.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum RecipientType
    {
        Internal = 1,
        External = 2,
    }
}
