/*
 * Response outcomes and their preliminary counterparts, numbered from 1, so 0 names no member.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum LastResponseStatus
    {
        Accepted = 1,
        Rejected = 2,
        Sent = 3,
        PreliminaryAccepted = 4,
        PreliminaryRejected = 5,
        PreliminarySent = 6
    }
}
