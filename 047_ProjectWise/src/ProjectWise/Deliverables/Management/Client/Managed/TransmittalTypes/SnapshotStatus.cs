/*
 * Snapshot states 0 to 5; None (0) is the default when unset.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum SnapshotStatus
    {
        None = 0,
        Outdated = 1,
        Current = 2,
        Newer = 3,
        Corrupt = 4,
        Missing = 5
    }
}
