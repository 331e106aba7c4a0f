namespace BRIRIBEX.Model.Enum
{
    public enum LastAnswerStatus
    {
        Accepted = 1,

        Rejected,

        Sent,

        PreliminaryAccepted,

        PreliminaryRejected,

        PreliminarySent,
        // Members callers name that no first-commit member is, each with a value of its own
        FinalResponse = 7,
        PreliminaryResponse = 8
    }
}
