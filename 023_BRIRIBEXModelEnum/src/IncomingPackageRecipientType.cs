/*
 * Role flags, so one recipient may combine the Primary, Advisor and Delegate bits.
 */
namespace BRIRIBEX.Model.Enum
{
    [System.Flags]
    public enum IncomingPackageRecipientType
    {
        None = 0,
        Primary = 1,
        Advisor = 2,
        Delegate = 4
    }
}
