/*
 * Answered is 1 and Pending is 2, so a zero value has no name.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum AdvisoryAnswerStatus
    {
        Answered = 1,
        Pending
    }
}
