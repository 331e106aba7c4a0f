/*
 * Review states numbered 0 to 4, with None as the zero default.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum DraftReviewState
    {
        None = 0,
        SentForReview,
        ReceivedForReview,
        Rejected,
        Accepted
    }
}
