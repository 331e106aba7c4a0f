/*
 * Draft issuing states; failure is the only negative value (-1), and None (0) is the default.
 */
namespace ProjectWise.Deliverables.Management.Client.Managed.TransmittalTypes
{
    public enum DraftIssuingStates
    {
        None = 0,
        PackingIssuingFailed = -1,
        PackingIssuingInProgress = 1,
        PackingIssuingComplete = 2,
        SentForReview = 3,
        RejectedByReviewer = 4,
        ReceivedForReview = 5,
    }
}
