/*
 * Flag states run from 1 to 32; Initial is zero, so HasFlag(Initial) is always true.
 */
namespace BRIRIBEX.Model.Enum
{
    [System.Flags]
    public enum ConversationState
    {
        Initial = 0,
        RequestInProgress = 1,
        RequestDone = 2,
        Final = 4,
        Success = 8,
        Locked = 16,
        Canceled = 32
    }
}
