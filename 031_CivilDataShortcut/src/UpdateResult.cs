/*
 * Outcome of an update; Reinitialise counts any value besides NoUpdates as a change.
 */
namespace CivilDataShortcut
{
    public enum UpdateResult
    {
        NoUpdates,
        LocalUpdates,
        DmsUpdates,
        CriticalUpdates
    }
}
