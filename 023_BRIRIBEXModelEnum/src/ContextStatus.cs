/*
 * Bit flags in which Default is zero and the bit value 1 is left unused, so states can combine.
 */
namespace BRIRIBEX.Model.Enum
{
    [System.Flags]
    public enum ContextStatus
    {
        Default = 0,
        Rejected = 2,
        Recalled = 4,
        Archived = 8,
        Completed = 16,
        InProgress = 32,
        ActionPending = 64
    }
}
