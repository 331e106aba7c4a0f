/*
 * Acknowledgement outcome; None (0) is the default when unset.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum PWAckStatus
    {
        None = 0,
        Acknowledged = 1,
        Rejected = 2,
    }
}
