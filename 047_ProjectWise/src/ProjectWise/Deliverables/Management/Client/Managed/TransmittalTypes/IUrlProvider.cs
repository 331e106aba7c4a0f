/*
 * Supplies a read-only portal URI as a string.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public interface IUrlProvider
    {
        string PortalUri { get; }
    }
}
