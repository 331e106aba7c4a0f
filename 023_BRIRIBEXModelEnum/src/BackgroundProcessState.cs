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

        // names that the transmittal service client (BTSTypes) uses
        NotProcessed = Initial,
        FinishedWithResult = Done,
        ResultSuccessfully = Success
    }
}
