namespace BRIRIBEX.Model.Enum
{
    public enum ResponseType : int
    {
        Pending = 0,
        Approved = 1,
        ApprovedWithComments = 2,
        ReviseResubmit = 3,
        Rejected = 4,
        WillNotRespond = 5,
        CommentOnly = 6,
        NoResponseRequired = 7,

        // Names that 104 (Bentley.Deliverables.Gateway) uses (added by H12).
        ApprovedExceptNoted = ApprovedWithComments,
        ApprovedExceptNotedResubmitRequired = ReviseResubmit,
        RejectedToRevise = ReviseResubmit,
        DeclinedtoRespond = WillNotRespond,
        Comment = CommentOnly,
        Commented = CommentOnly,
        None = NoResponseRequired,
        Acknowledgment = NoResponseRequired, // the name 047 and 104 use (H19)
    }
}
