namespace BRIRIBEX.Model.Enum
{
    public enum DraftReviewState
    {
        None = 0,
        SentForReview,
        ReceivedForReview,
        Rejected,
        Accepted,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        Closed = 5,
    }
}
