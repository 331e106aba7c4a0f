/*
 * Answer statuses numbered 1 to 6, with the three Preliminary ones declared after the final ones.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum LastAnswerStatus
    {
        Accepted = 1,

        Rejected,

        Sent,

        PreliminaryAccepted,

        PreliminaryRejected,

        PreliminarySent
    }
}
