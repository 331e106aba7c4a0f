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

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        FinalResponse = 7,
        PreliminaryResponse = 8,
    }
}
