namespace BRIRIBEX.Model.Enum
{
    [System.Flags]
    public enum BackgroundProcessState
    {
        Initial = 1,
        InProgress = 2,
        Done = 4,
        Success = 8,
        Canceled = 16,
        // Members callers name that no first-commit member is, each with a value of its own
        NotProcessed = 32,
        FinishedWithResult = 64,
        ResultSuccessfully = 128
    }
}
