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
        // Members callers name that no first-commit member is, each with a value of its own
        ApprovedExceptNoted = 8,
        ApprovedExceptNotedResubmitRequired = 9,
        RejectedToRevise = 10,
        DeclinedtoRespond = 11,
        Comment = 12,
        Commented = 13,
        None = 14,
        Acknowledgment = 15
    }
}
