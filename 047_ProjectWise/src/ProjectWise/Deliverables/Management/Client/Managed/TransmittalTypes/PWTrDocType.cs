/*
 * How a document is treated; Regular (0) is the default.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum PWTrDocType
    {
        Regular = 0,
        Reference = 1,
        Ignored = 2,
    }
}
