/*
 * Accept is 1 and Reject is 2, so zero names neither.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum InvitationResponseType
    {
        Accept = 1,
        Reject
    }
}
