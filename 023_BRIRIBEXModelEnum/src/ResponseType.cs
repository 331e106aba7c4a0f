/*
 * Response outcomes as ints; Pending is 0, so an unassigned value reads as Pending.
 */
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
    }
}
