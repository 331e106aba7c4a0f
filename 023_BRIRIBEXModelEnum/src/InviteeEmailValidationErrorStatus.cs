/*
 * Validation outcomes numbered 0 to 2, where None marks the absence of an error.
 */
namespace BRIRIBEX.Model.Enum
{
    public enum InviteeEmailValidationErrorStatus
    {
        None = 0,
        UnknownEmail = 1,
        OrgHasNoProject = 2
    }
}
