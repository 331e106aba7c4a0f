/*
 * Pwdm error ids, where None is zero and Cancelled marks a cancellation.
 */
namespace Bentley.Deliverables.WebUI.ErrorHandling
{
    public enum PwdmErrorId
    {
        None = 0,
        Cancelled = 1
    }
}
