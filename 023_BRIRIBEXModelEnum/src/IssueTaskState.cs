/*
 * Lists task states with fixed values one through four; the default value zero names no state.
 */
namespace BRIRIBEX.Model.Enum
{
    /// <summary>
    /// Состояние задачи.
    /// </summary>
    public enum IssueTaskState
    {
#pragma warning disable 1591
        InProgress = 1,
        Done = 2,
        Failed = 3,
        Canceled = 4
#pragma warning restore 1591
    }
}
