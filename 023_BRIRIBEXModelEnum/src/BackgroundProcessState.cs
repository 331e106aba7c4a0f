/*
 * A flag set of five powers of two; no member is zero, so an empty state prints as 0.
 */
namespace BRIRIBEX.Model.Enum
{
    [System.Flags]
    public enum BackgroundProcessState
    {
        Initial = 1,
        InProgress = 2,
        Done = 4,
        Success = 8,
        Canceled = 16
    }
}
