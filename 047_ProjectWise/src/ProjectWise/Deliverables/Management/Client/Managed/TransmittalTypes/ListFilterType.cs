/*
 * List filters; All is 3, which equals Transmittal | RFI bitwise.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum ListFilterType
    {
        None = 0,
        Transmittal = 1,
        RFI = 2,
        All = 3
    }
}
