namespace BRIRIBEX.Model.Enum
{
    public enum AdvisoryAnswerStatus
    {
        Answered = 1,
        Pending,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        PendingAdvisory = Pending,
    }
}
